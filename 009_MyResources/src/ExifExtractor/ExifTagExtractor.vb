Imports MetadataExtractor
Imports MetadataExtractor.Formats.Exif

Namespace GALMEZA.ExifExtractor

    ''' <summary>
    ''' Reads the EXIF tags of a picture (main image, EXIF and GPS directories; the thumbnail's tags
    ''' are left out). The tags are read by the MetadataExtractor package; names, descriptions and
    ''' enumerated values come from this assembly's resources. Tags without a value are skipped.
    ''' </summary>
    Public NotInheritable Class ExifTagExtractor

        ''' <summary>
        ''' The constructor is private and every member is Shared, so the class is used only through
        ''' GetPictureTags and is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ' EXIF / GDI+ property id -> resource key (the GDI+ PropertyTag name).
        Private Shared ReadOnly TagKeys As New Dictionary(Of Integer, String) From {
            {&H0, "GpsVer"}, {&H1, "GpsLatitudeRef"}, {&H2, "GpsLatitude"}, {&H3, "GpsLongitudeRef"},
            {&H4, "GpsLongitude"}, {&H5, "GpsAltitudeRef"}, {&H6, "GpsAltitude"}, {&H7, "GpsGpsTime"},
            {&H8, "GpsGpsSatellites"}, {&H9, "GpsGpsStatus"}, {&HA, "GpsGpsMeasureMode"}, {&HB, "GpsGpsDop"},
            {&HC, "GpsSpeedRef"}, {&HD, "GpsSpeed"}, {&HE, "GpsTrackRef"}, {&HF, "GpsTrack"},
            {&H10, "GpsImgDirRef"}, {&H11, "GpsImgDir"}, {&H12, "GpsMapDatum"}, {&H13, "GpsDestLatRef"},
            {&H14, "GpsDestLat"}, {&H15, "GpsDestLongRef"}, {&H16, "GpsDestLong"}, {&H17, "GpsDestBearRef"},
            {&H18, "GpsDestBear"}, {&H19, "GpsDestDistRef"}, {&H1A, "GpsDestDist"}, {&H1B, "GpsProcessingMethod"},
            {&H1C, "GpsAreaInformation"}, {&H1D, "GpsDateStamp"}, {&H1E, "GpsDifferential"},
            {&H100, "ImageWidth"}, {&H101, "ImageHeight"}, {&H102, "BitsPerSample"}, {&H103, "Compression"},
            {&H106, "PhotometricInterp"}, {&H10E, "ImageDescription"}, {&H10F, "EquipMake"}, {&H110, "EquipModel"},
            {&H111, "StripOffsets"}, {&H112, "Orientation"}, {&H115, "SamplesPerPixel"}, {&H116, "RowsPerStrip"},
            {&H117, "StripBytesCount"}, {&H11A, "XResolution"}, {&H11B, "YResolution"}, {&H11C, "PlanarConfig"},
            {&H128, "ResolutionUnit"}, {&H12D, "TransferFunction"}, {&H131, "SoftwareUsed"}, {&H132, "DateTime"},
            {&H13B, "Artist"}, {&H13E, "WhitePoint"}, {&H13F, "PrimaryChromaticities"},
            {&H201, "JPEGInterFormat"}, {&H202, "JPEGInterLength"}, {&H211, "YCbCrCoefficients"},
            {&H212, "YCbCrSubsampling"}, {&H213, "YCbCrPositioning"}, {&H214, "REFBlackWhite"},
            {&H8298, "Copyright"}, {&H829A, "ExifExposureTime"}, {&H829D, "ExifFNumber"},
            {&H8822, "ExifExposureProg"}, {&H8824, "ExifSpectralSense"}, {&H8827, "ExifISOSpeed"}, {&H8828, "ExifOECF"},
            {&H9000, "ExifVer"}, {&H9003, "ExifDTOrig"}, {&H9004, "ExifDTDigitized"}, {&H9101, "ExifCompConfig"},
            {&H9102, "ExifCompBPP"}, {&H9201, "ExifShutterSpeed"}, {&H9202, "ExifAperture"}, {&H9203, "ExifBrightness"},
            {&H9204, "ExifExposureBias"}, {&H9205, "ExifMaxAperture"}, {&H9206, "ExifSubjectDist"},
            {&H9207, "ExifMeteringMode"}, {&H9208, "ExifLightSource"}, {&H9209, "ExifFlash"}, {&H920A, "ExifFocalLength"},
            {&H9214, "ExifSubjectArea"}, {&H9286, "ExifUserComment"}, {&H9290, "ExifDTSubsec"},
            {&H9291, "ExifDTOrigSS"}, {&H9292, "ExifDTDigSS"}, {&HA000, "ExifFPXVer"}, {&HA001, "ExifColorSpace"},
            {&HA002, "ExifPixXDim"}, {&HA003, "ExifPixYDim"}, {&HA004, "ExifRelatedWav"}, {&HA20B, "ExifFlashEnergy"},
            {&HA20C, "ExifSpatialFR"}, {&HA20E, "ExifFocalXRes"}, {&HA20F, "ExifFocalYRes"}, {&HA210, "ExifFocalResUnit"},
            {&HA214, "ExifSubjectLoc"}, {&HA215, "ExifExposureIndex"}, {&HA217, "ExifSensingMethod"},
            {&HA300, "ExifFileSource"}, {&HA301, "ExifSceneType"}, {&HA302, "ExifCfaPattern"},
            {&HA401, "CustomRendered"}, {&HA402, "ExposureMode"}, {&HA403, "WhiteBalance"}, {&HA404, "DigitalZoomRatio"},
            {&HA405, "FocalLengthIn35mmFilm"}, {&HA406, "SceneCaptureType"}, {&HA407, "GainControl"}, {&HA408, "Contrast"},
            {&HA409, "Saturation"}, {&HA40A, "Sharpness"}, {&HA40B, "DeviceSettingDescription"},
            {&HA40C, "SubjectDistanceRange"}}

        ' Enumerated tags: resource key of the tag -> (raw value -> PropertyValue key).
        Private Shared ReadOnly EnumValues As New Dictionary(Of String, Dictionary(Of String, String)) From {
            {"Compression", Map("1", "Uncompressed", "6", "JPEGCompression")},
            {"PhotometricInterp", Map("2", "RGB", "6", "YCbCr")},
            {"Orientation", Map("1", "TopLeft", "2", "TopRight", "3", "BottomRight", "4", "BottomLeft",
                                "5", "LeftTop", "6", "RightTop", "7", "RightBottom", "8", "LeftBottom")},
            {"ResolutionUnit", Map("1", "None", "2", "Inch", "3", "Centimeter")},
            {"ExifFocalResUnit", Map("1", "None", "2", "Inches", "3", "Centimeter", "4", "Millimeter")},
            {"YCbCrPositioning", Map("1", "Centered", "2", "CoSited")},
            {"ExifExposureProg", Map("0", "NotDefined", "1", "Manual", "2", "NormalProgram", "3", "AperturePriority",
                                     "4", "ShutterPriority", "5", "CreativeProgram", "6", "ActionProgram",
                                     "7", "PortraitMode", "8", "LandscapeMode")},
            {"ExifMeteringMode", Map("0", "Unknown", "1", "Average", "2", "CenterWeightedAverage", "3", "Spot",
                                     "4", "MultiSpot", "5", "Pattern", "6", "MMPartial", "255", "Other")},
            {"ExifLightSource", Map("0", "Unknown", "1", "Daylight", "2", "Fluorescent", "3", "Tungsten", "4", "Flash",
                                    "9", "FineWeather", "10", "CloudyWeather", "11", "Shade", "12", "DaylightFluorescent",
                                    "13", "DayWhiteFluorescent", "14", "CoolWhiteFluorescent", "15", "WhiteFluorescent",
                                    "17", "StandardLightA", "18", "StandardLightB", "19", "StandardLightC",
                                    "20", "D55", "21", "D65", "22", "D75", "23", "D50", "24", "ISOStudioTungsten",
                                    "255", "OtherLightSource")},
            {"ExifFlash", Map("0", "FlashDidNotFire", "1", "FlashFired", "5", "StrobeReturnLightNotDetected",
                              "7", "StrobeReturnLightDetected", "9", "FlashFiredCompulsoryFlashMode",
                              "13", "FlashFiredCompulsoryFlashModeReturnLightNotDetected",
                              "15", "FlashFiredCompulsoryFlashModeReturnLightDetected",
                              "16", "FlashDidNotFireCompulsoryFlashMode", "24", "FlashDidNotFireAutoMode",
                              "25", "FlashFiredAutoMode", "29", "FlashFiredAutoModeReturnLightNotDetected",
                              "31", "FlashFiredAutoModeReturnLightDetected", "32", "NoFlashFunction",
                              "65", "FlashFiredRedEyeReductionMode",
                              "69", "FlashFiredRedEyeReductionModeReturnLightNotDetected",
                              "71", "FlashFiredRedEyeReductionModeReturnLightDetected",
                              "73", "FlashFiredCompulsoryFlashModeRedEyeReductionMode",
                              "77", "FlashFiredCompulsoryFlashModeRedEyeReductionModeReturnLightNotDetected",
                              "79", "FlashFiredCompulsoryFlashModeRedEyeReductionModeReturnLightDetected",
                              "89", "FlashFiredAutoModeRedEyeReductionMode",
                              "93", "FlashFiredAutoModeReturnLightNotDetectedRedEyeReductionMode",
                              "95", "FlashFiredAutoModeReturnLightDetectedRedEyeReductionMode")},
            {"ExifColorSpace", Map("1", "SRGB", "65535", "Uncalibrated")},
            {"ExifSensingMethod", Map("1", "NotDefined", "2", "OneChipColorAreaSensor", "3", "TwoChipColorAreaSensor",
                                      "4", "ThreeChipColorAreaSensor", "5", "ColorSequentialAreaSensor",
                                      "7", "TrilinearSensor", "8", "ColorSequentialLinearSensor")},
            {"ExifFileSource", Map("3", "DSC")},
            {"ExifSceneType", Map("1", "DirectlyPhotographedImage")},
            {"CustomRendered", Map("0", "NormalProcess", "1", "CustomProcess")},
            {"ExposureMode", Map("0", "AutoExposure", "1", "ManualExposure", "2", "AutoBracket")},
            {"WhiteBalance", Map("0", "AutoWhiteBalance", "1", "ManualWhiteBalance")},
            {"SceneCaptureType", Map("0", "Standard", "1", "Landscape", "2", "Portrait", "3", "NightScene")},
            {"GainControl", Map("0", "None")},
            {"Contrast", Map("0", "Normal", "1", "Soft", "2", "Hard")},
            {"Sharpness", Map("0", "Normal", "1", "Soft", "2", "Hard")},
            {"Saturation", Map("0", "Normal", "1", "LowSaturation", "2", "HighSaturation")},
            {"SubjectDistanceRange", Map("0", "Unknown", "1", "Macro", "2", "CloseView", "3", "DistantView")},
            {"ExifFPXVer", Map("0100", "FlashpixFormatVersion10")},
            {"GpsLatitudeRef", Map("N", "North", "S", "South")},
            {"GpsDestLatRef", Map("N", "North", "S", "South")},
            {"GpsLongitudeRef", Map("E", "East", "W", "West")},
            {"GpsDestLongRef", Map("E", "East", "W", "West")},
            {"GpsAltitudeRef", Map("0", "SeaLevel")},
            {"GpsSpeedRef", Map("K", "KilometersPerHour", "M", "MilesPerHour", "N", "Knots")},
            {"GpsTrackRef", Map("T", "TrueDirection", "M", "MagneticDirection")},
            {"GpsImgDirRef", Map("T", "TrueDirection", "M", "MagneticDirection")},
            {"GpsDestBearRef", Map("T", "TrueDirection", "M", "MagneticDirection")},
            {"GpsGpsStatus", Map("A", "MeasurementInProgress", "V", "MeasurementInteroperability")},
            {"GpsGpsMeasureMode", Map("2", "TwoDimensionalMeasurement", "3", "ThreeDimensionalMeasurement")},
            {"GpsDifferential", Map("0", "MeasurementWithoutDifferentialCorrection", "1", "DifferentialCorrectionApplied")}}

        ''' <summary>
        ''' Builds one value table from alternating arguments (raw value, then PropertyValue
        ''' resource key), so Map("1", "A", "2", "B") gives {"1" -&gt; "A", "2" -&gt; "B"}. The loop
        ''' stops at Length - 2, so a trailing unpaired argument is ignored. A repeated raw value
        ''' keeps its last key.
        ''' </summary>
        Private Shared Function Map(ParamArray pairs As String()) As Dictionary(Of String, String)
            ' The comparer is case-insensitive, so a raw GPS reference read as "n" still matches
            ' "N" and gives "North".
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To pairs.Length - 2 Step 2
                result(pairs(i)) = pairs(i + 1)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Reads the tags of the picture in <paramref name="file"/>. A stream that holds no picture
        ''' (or no EXIF data) gives an empty list.
        ''' </summary>
        Public Shared Function GetPictureTags(file As System.IO.Stream) As List(Of ExifTag)
            ' The list is filled in the reader's directory and tag order. On every early exit it
            ' is returned empty, never Nothing.
            Dim result As New List(Of ExifTag)
            If file Is Nothing Then Return result
            ' The reader starts at the stream's current position, so a seekable stream is rewound
            ' first in case the caller has already read from it.
            If file.CanSeek Then file.Position = 0

            ' Declared outside the Try so the loop below can use it once reading has succeeded.
            Dim directories As IEnumerable(Of Directory)
            Try
                ' Only ImageProcessingException, the reader's signal that the data is not a
                ' supported picture, is turned into an empty list. Any other exception thrown
                ' while reading reaches the caller.
                directories = ImageMetadataReader.ReadMetadata(file)
            Catch ex As ImageProcessingException
                Return result
            Finally
                ' Runs on success, on the caught failure and on any other exception, so a seekable
                ' stream is always left at its start for the caller to reuse.
                If file.CanSeek Then file.Position = 0
            End Try

            For Each dir As Directory In directories
                ' Only the main-image, EXIF sub-IFD and GPS directories are kept. Any other
                ' directory type is skipped whole.
                If Not (TypeOf dir Is ExifIfd0Directory OrElse TypeOf dir Is ExifSubIfdDirectory OrElse TypeOf dir Is GpsDirectory) Then
                    Continue For
                End If
                For Each t As Tag In dir.Tags
                    ' FormatValue returns Nothing for a tag without a value, so such tags fall out
                    ' at the next check together with empty ones.
                    Dim value As String = FormatValue(dir, t)
                    ' A value made only of whitespace counts as empty, so such tags are also left
                    ' out of the result.
                    If String.IsNullOrEmpty(value) OrElse value.Trim().Length = 0 Then Continue For

                    Dim key As String = Nothing
                    ' The reader's numeric tag type becomes the ExifTag id. This is the same
                    ' number used as the key into TagKeys.
                    Dim pictureTag As New ExifTag With {.Id = t.Type, .Value = value}
                    If TagKeys.TryGetValue(t.Type, key) Then
                        ' Name and description come from two resource sets sharing the TagKeys
                        ' key. ResourceManager.GetString gives Nothing when a set has no entry for
                        ' the key.
                        pictureTag.Name = My.Resources.PropertyName.ResourceManager.GetString(key)
                        pictureTag.Description = My.Resources.PropertyDescription.ResourceManager.GetString(key)
                    Else
                        ' A tag with no TagKeys entry keeps the reader's own name and gets no
                        ' description.
                        pictureTag.Name = t.Name
                    End If
                    result.Add(pictureTag)
                Next
            Next
            Return result
        End Function

        ''' <summary>
        ''' Looks up a PropertyValue resource. A missing key gives Nothing, which the &amp;
        ''' concatenations in FormatValue treat as an empty string.
        ''' </summary>
        Private Shared Function ValueText(key As String) As String
            Return My.Resources.PropertyValue.ResourceManager.GetString(key)
        End Function

        ''' <summary>The value of one tag as text, with the enumerated values and units from the resources.</summary>
        Private Shared Function FormatValue(dir As Directory, t As Tag) As String
            ' GetObject returns the tag's raw value as the reader stored it, such as a string, a
            ' Rational, an array or a byte block. That raw type chooses the branch below.
            Dim raw As Object = dir.GetObject(t.Type)
            If raw Is Nothing Then Return Nothing

            Dim key As String = Nothing
            ' The return value is ignored. When the id is not in TagKeys, key stays Nothing and
            ' the value is returned unformatted at the key check further down.
            TagKeys.TryGetValue(t.Type, key)

            ' Undefined byte blocks (user comment, maker notes, patterns...) are described by the reader.
            If TypeOf raw Is Byte() AndAlso key <> "ExifFPXVer" AndAlso key <> "ExifVer" AndAlso key <> "GpsVer" Then
                ' The three version tags are excluded from this branch because VersionText needs
                ' their raw bytes.
                Dim text As String = dir.GetDescription(t.Type)
                ' NUL padding and spaces are trimmed from both ends of the reader's text. A
                ' Nothing description stays Nothing, so the caller drops the tag.
                Return If(text Is Nothing, Nothing, text.Trim(ChrW(0), " "c))
            End If

            ' The raw value as invariant text, for example "2.8" for the rational 28/10. Both the
            ' enum lookup and the unit cases below start from it.
            Dim plain As String = RawText(raw)
            If key Is Nothing Then Return plain

            Dim values As Dictionary(Of String, String) = Nothing
            ' For an enumerated tag, the trimmed text is matched case-insensitively. For example,
            ' Orientation with raw value 6 gives "6", then the key "RightTop", then that
            ' resource's text.
            If EnumValues.TryGetValue(key, values) Then
                Dim valueKey As String = Nothing
                If values.TryGetValue(plain.Trim(), valueKey) Then Return ValueText(valueKey)
                ' An enumerated value missing from its table shows the "Reserved" text. ExifFPXVer
                ' is exempt and falls through to the version formatting below.
                If key <> "ExifFPXVer" Then Return ValueText("Reserved")
            End If

            Select Case key
                Case "ExifVer", "ExifFPXVer", "GpsVer"
                    ' The "Version" resource text, a space, then VersionText's result, for example
                    ' "Version 2.20" for the characters "0220".
                    Return ValueText("Version") & " " & VersionText(raw)
                Case "ExifExposureTime"
                    ' Exposure times below one second are shown as a fraction. For example,
                    ' 10/2500 gives "1/250" followed by the "Second" resource text.
                    Return RationalText(raw, True) & " " & ValueText("Second")
                Case "ExifFNumber"
                    ' The "F" resource text, a slash, then the number, so 28/10 becomes F text +
                    ' "/2.8".
                    Return ValueText("F") & "/" & plain
                Case "ExifExposureBias"
                    Return plain & " " & ValueText("eV")
                Case "ExifISOSpeed"
                    Return ValueText("ISO") & " " & plain
                Case "ExifFocalLength", "FocalLengthIn35mmFilm"
                    Return plain & " " & ValueText("Millimeter")
                Case "GpsAltitude"
                    Return plain & " " & ValueText("Meters")
                Case Else
                    ' Covers every mapped tag without an enum table or a unit, such as dates, text
                    ' fields and GPS coordinates.
                    Return plain
            End Select
        End Function

        ''' <summary>
        ''' Version tags may arrive as raw bytes or as text, and both shapes are handled here.
        ''' </summary>
        Private Shared Function VersionText(raw As Object) As String
            Dim digits As String
            If TypeOf raw Is Byte() Then
                Dim bytes = DirectCast(raw, Byte())
                If bytes.All(Function(b) b < 10) Then
                    Return String.Join(".", bytes.Select(Function(b) b.ToString()))
                End If
                ' Any other bytes are read as ASCII characters, so the bytes of "0220" give the
                ' string "0220".
                digits = System.Text.Encoding.ASCII.GetString(bytes)
            Else
                digits = raw.ToString()
            End If
            If digits.Length = 4 AndAlso digits.All(AddressOf Char.IsDigit) Then
                ' A four-digit string becomes major.minor. CInt drops the leading zero of the
                ' first pair and the second pair is kept as is, so "0220" gives "2.20" and "0100"
                ' gives "1.00".
                Return CInt(digits.Substring(0, 2)).ToString() & "." & digits.Substring(2)
            End If
            ' Text that is not exactly four digits is returned unchanged.
            Return digits
        End Function

        ''' <summary>
        ''' With asFraction set, a non-zero rational below 1 in magnitude is written as 1/N. N is
        ''' the denominator divided by the numerator, rounded, so 1/3 becomes "1/3" and 3/1000
        ''' becomes "1/333".
        ''' </summary>
        Private Shared Function RationalText(raw As Object, asFraction As Boolean) As String
            If TypeOf raw Is Rational Then
                Dim r = DirectCast(raw, Rational)
                ' The zero checks avoid a division by zero. The magnitude check keeps values of
                ' one or more, such as 2/1, on the decimal path, which gives "2".
                If asFraction AndAlso r.Numerator <> 0 AndAlso r.Denominator <> 0 AndAlso Math.Abs(r.ToDouble()) < 1 Then
                    Return "1/" & Math.Round(r.Denominator / CDbl(r.Numerator)).ToString(Globalization.CultureInfo.InvariantCulture)
                End If
            End If
            ' Non-rationals, and rationals not written as a fraction, use the same text as every
            ' other value.
            Return RawText(raw)
        End Function

        ''' <summary>
        ''' Turns any raw value into invariant-culture text, so decimal points stay "." whatever the
        ''' machine's culture. Arrays are handled by recursion over their elements.
        ''' </summary>
        Private Shared Function RawText(raw As Object) As String
            ' The cases are tested top to bottom. The specific string and Rational types come
            ' before the general Array and IFormattable cases so that they get their own
            ' formatting.
            Select Case True
                Case TypeOf raw Is String
                    ' Trims the NUL padding and spaces that fixed-length EXIF strings can carry at
                    ' either end.
                    Return DirectCast(raw, String).Trim(ChrW(0), " "c)
                Case TypeOf raw Is StringValue
                    Return DirectCast(raw, StringValue).ToString().Trim(ChrW(0), " "c)
                Case TypeOf raw Is Rational
                    ' At most four decimals, with trailing zeros dropped. For example, 1/3 gives
                    ' "0.3333" and 28/10 gives "2.8".
                    Return DirectCast(raw, Rational).ToDouble().ToString("0.####", Globalization.CultureInfo.InvariantCulture)
                Case TypeOf raw Is Rational()
                    ' Each rational is formatted on its own and the results are joined by single
                    ' spaces. For example, the GPS triple 51/1, 30/1, 1234/100 gives "51 30
                    ' 12.34".
                    Return String.Join(" ", DirectCast(raw, Rational()).Select(Function(r) RawText(r)))
                Case TypeOf raw Is Array
                    Dim parts As New List(Of String)
                    ' Elements of any other array are formatted the same way, so an Integer array
                    ' {8, 8, 8} gives "8 8 8".
                    For Each item In DirectCast(raw, Array)
                        parts.Add(RawText(item))
                    Next
                    Return String.Join(" ", parts)
                Case TypeOf raw Is IFormattable
                    ' Numbers and other IFormattable values use the default format with the
                    ' invariant culture.
                    Return DirectCast(raw, IFormattable).ToString(Nothing, Globalization.CultureInfo.InvariantCulture)
                Case Else
                    Return raw.ToString()
            End Select
        End Function

    End Class

End Namespace
