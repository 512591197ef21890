Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class PropertyName

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("PropertyName", GetType(PropertyName).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property Artist() As String
            Get
                Return ResourceManager.GetString("Artist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BitsPerSample() As String
            Get
                Return ResourceManager.GetString("BitsPerSample", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Compression() As String
            Get
                Return ResourceManager.GetString("Compression", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Contrast() As String
            Get
                Return ResourceManager.GetString("Contrast", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Copyright() As String
            Get
                Return ResourceManager.GetString("Copyright", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CustomRendered() As String
            Get
                Return ResourceManager.GetString("CustomRendered", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DateTime() As String
            Get
                Return ResourceManager.GetString("DateTime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeviceSettingDescription() As String
            Get
                Return ResourceManager.GetString("DeviceSettingDescription", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DigitalZoomRatio() As String
            Get
                Return ResourceManager.GetString("DigitalZoomRatio", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EquipMake() As String
            Get
                Return ResourceManager.GetString("EquipMake", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EquipModel() As String
            Get
                Return ResourceManager.GetString("EquipModel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifAperture() As String
            Get
                Return ResourceManager.GetString("ExifAperture", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifBrightness() As String
            Get
                Return ResourceManager.GetString("ExifBrightness", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifCfaPattern() As String
            Get
                Return ResourceManager.GetString("ExifCfaPattern", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifColorSpace() As String
            Get
                Return ResourceManager.GetString("ExifColorSpace", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifCompBPP() As String
            Get
                Return ResourceManager.GetString("ExifCompBPP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifCompConfig() As String
            Get
                Return ResourceManager.GetString("ExifCompConfig", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifDTDigitized() As String
            Get
                Return ResourceManager.GetString("ExifDTDigitized", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifDTDigSS() As String
            Get
                Return ResourceManager.GetString("ExifDTDigSS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifDTOrig() As String
            Get
                Return ResourceManager.GetString("ExifDTOrig", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifDTOrigSS() As String
            Get
                Return ResourceManager.GetString("ExifDTOrigSS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifDTSubsec() As String
            Get
                Return ResourceManager.GetString("ExifDTSubsec", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifExposureBias() As String
            Get
                Return ResourceManager.GetString("ExifExposureBias", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifExposureIndex() As String
            Get
                Return ResourceManager.GetString("ExifExposureIndex", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifExposureProg() As String
            Get
                Return ResourceManager.GetString("ExifExposureProg", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifExposureTime() As String
            Get
                Return ResourceManager.GetString("ExifExposureTime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifFileSource() As String
            Get
                Return ResourceManager.GetString("ExifFileSource", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifFlash() As String
            Get
                Return ResourceManager.GetString("ExifFlash", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifFlashEnergy() As String
            Get
                Return ResourceManager.GetString("ExifFlashEnergy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifFNumber() As String
            Get
                Return ResourceManager.GetString("ExifFNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifFocalLength() As String
            Get
                Return ResourceManager.GetString("ExifFocalLength", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifFocalResUnit() As String
            Get
                Return ResourceManager.GetString("ExifFocalResUnit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifFocalXRes() As String
            Get
                Return ResourceManager.GetString("ExifFocalXRes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifFocalYRes() As String
            Get
                Return ResourceManager.GetString("ExifFocalYRes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifFPXVer() As String
            Get
                Return ResourceManager.GetString("ExifFPXVer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifISOSpeed() As String
            Get
                Return ResourceManager.GetString("ExifISOSpeed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifLightSource() As String
            Get
                Return ResourceManager.GetString("ExifLightSource", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifMaxAperture() As String
            Get
                Return ResourceManager.GetString("ExifMaxAperture", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifMeteringMode() As String
            Get
                Return ResourceManager.GetString("ExifMeteringMode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifOECF() As String
            Get
                Return ResourceManager.GetString("ExifOECF", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifPixXDim() As String
            Get
                Return ResourceManager.GetString("ExifPixXDim", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifPixYDim() As String
            Get
                Return ResourceManager.GetString("ExifPixYDim", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifRelatedWav() As String
            Get
                Return ResourceManager.GetString("ExifRelatedWav", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifSceneType() As String
            Get
                Return ResourceManager.GetString("ExifSceneType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifSensingMethod() As String
            Get
                Return ResourceManager.GetString("ExifSensingMethod", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifShutterSpeed() As String
            Get
                Return ResourceManager.GetString("ExifShutterSpeed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifSpatialFR() As String
            Get
                Return ResourceManager.GetString("ExifSpatialFR", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifSpectralSense() As String
            Get
                Return ResourceManager.GetString("ExifSpectralSense", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifSubjectArea() As String
            Get
                Return ResourceManager.GetString("ExifSubjectArea", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifSubjectDist() As String
            Get
                Return ResourceManager.GetString("ExifSubjectDist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifSubjectLoc() As String
            Get
                Return ResourceManager.GetString("ExifSubjectLoc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifUserComment() As String
            Get
                Return ResourceManager.GetString("ExifUserComment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExifVer() As String
            Get
                Return ResourceManager.GetString("ExifVer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExposureMode() As String
            Get
                Return ResourceManager.GetString("ExposureMode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FocalLengthIn35mmFilm() As String
            Get
                Return ResourceManager.GetString("FocalLengthIn35mmFilm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GainControl() As String
            Get
                Return ResourceManager.GetString("GainControl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsAltitude() As String
            Get
                Return ResourceManager.GetString("GpsAltitude", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsAltitudeRef() As String
            Get
                Return ResourceManager.GetString("GpsAltitudeRef", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsAreaInformation() As String
            Get
                Return ResourceManager.GetString("GpsAreaInformation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsDateStamp() As String
            Get
                Return ResourceManager.GetString("GpsDateStamp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsDestBear() As String
            Get
                Return ResourceManager.GetString("GpsDestBear", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsDestBearRef() As String
            Get
                Return ResourceManager.GetString("GpsDestBearRef", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsDestDist() As String
            Get
                Return ResourceManager.GetString("GpsDestDist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsDestDistRef() As String
            Get
                Return ResourceManager.GetString("GpsDestDistRef", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsDestLat() As String
            Get
                Return ResourceManager.GetString("GpsDestLat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsDestLatRef() As String
            Get
                Return ResourceManager.GetString("GpsDestLatRef", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsDestLong() As String
            Get
                Return ResourceManager.GetString("GpsDestLong", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsDestLongRef() As String
            Get
                Return ResourceManager.GetString("GpsDestLongRef", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsDifferential() As String
            Get
                Return ResourceManager.GetString("GpsDifferential", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsGpsDop() As String
            Get
                Return ResourceManager.GetString("GpsGpsDop", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsGpsMeasureMode() As String
            Get
                Return ResourceManager.GetString("GpsGpsMeasureMode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsGpsSatellites() As String
            Get
                Return ResourceManager.GetString("GpsGpsSatellites", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsGpsStatus() As String
            Get
                Return ResourceManager.GetString("GpsGpsStatus", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsGpsTime() As String
            Get
                Return ResourceManager.GetString("GpsGpsTime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsImgDir() As String
            Get
                Return ResourceManager.GetString("GpsImgDir", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsImgDirRef() As String
            Get
                Return ResourceManager.GetString("GpsImgDirRef", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsLatitude() As String
            Get
                Return ResourceManager.GetString("GpsLatitude", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsLatitudeRef() As String
            Get
                Return ResourceManager.GetString("GpsLatitudeRef", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsLongitude() As String
            Get
                Return ResourceManager.GetString("GpsLongitude", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsLongitudeRef() As String
            Get
                Return ResourceManager.GetString("GpsLongitudeRef", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsMapDatum() As String
            Get
                Return ResourceManager.GetString("GpsMapDatum", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsProcessingMethod() As String
            Get
                Return ResourceManager.GetString("GpsProcessingMethod", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsSpeed() As String
            Get
                Return ResourceManager.GetString("GpsSpeed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsSpeedRef() As String
            Get
                Return ResourceManager.GetString("GpsSpeedRef", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsTrack() As String
            Get
                Return ResourceManager.GetString("GpsTrack", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsTrackRef() As String
            Get
                Return ResourceManager.GetString("GpsTrackRef", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GpsVer() As String
            Get
                Return ResourceManager.GetString("GpsVer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ImageDescription() As String
            Get
                Return ResourceManager.GetString("ImageDescription", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ImageHeight() As String
            Get
                Return ResourceManager.GetString("ImageHeight", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ImageWidth() As String
            Get
                Return ResourceManager.GetString("ImageWidth", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property JPEGInterFormat() As String
            Get
                Return ResourceManager.GetString("JPEGInterFormat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property JPEGInterLength() As String
            Get
                Return ResourceManager.GetString("JPEGInterLength", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Orientation() As String
            Get
                Return ResourceManager.GetString("Orientation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PhotometricInterp() As String
            Get
                Return ResourceManager.GetString("PhotometricInterp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PlanarConfig() As String
            Get
                Return ResourceManager.GetString("PlanarConfig", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrimaryChromaticities() As String
            Get
                Return ResourceManager.GetString("PrimaryChromaticities", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property REFBlackWhite() As String
            Get
                Return ResourceManager.GetString("REFBlackWhite", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResolutionUnit() As String
            Get
                Return ResourceManager.GetString("ResolutionUnit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RowsPerStrip() As String
            Get
                Return ResourceManager.GetString("RowsPerStrip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SamplesPerPixel() As String
            Get
                Return ResourceManager.GetString("SamplesPerPixel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Saturation() As String
            Get
                Return ResourceManager.GetString("Saturation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SceneCaptureType() As String
            Get
                Return ResourceManager.GetString("SceneCaptureType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Sharpness() As String
            Get
                Return ResourceManager.GetString("Sharpness", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SoftwareUsed() As String
            Get
                Return ResourceManager.GetString("SoftwareUsed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StripBytesCount() As String
            Get
                Return ResourceManager.GetString("StripBytesCount", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StripOffsets() As String
            Get
                Return ResourceManager.GetString("StripOffsets", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SubjectDistanceRange() As String
            Get
                Return ResourceManager.GetString("SubjectDistanceRange", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TransferFunction() As String
            Get
                Return ResourceManager.GetString("TransferFunction", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WhiteBalance() As String
            Get
                Return ResourceManager.GetString("WhiteBalance", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WhitePoint() As String
            Get
                Return ResourceManager.GetString("WhitePoint", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property XResolution() As String
            Get
                Return ResourceManager.GetString("XResolution", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property YCbCrCoefficients() As String
            Get
                Return ResourceManager.GetString("YCbCrCoefficients", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property YCbCrPositioning() As String
            Get
                Return ResourceManager.GetString("YCbCrPositioning", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property YCbCrSubsampling() As String
            Get
                Return ResourceManager.GetString("YCbCrSubsampling", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property YResolution() As String
            Get
                Return ResourceManager.GetString("YResolution", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
