Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class PropertyValue
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode()")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("PropertyValue", GetType(PropertyValue).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''    Overrides the current thread's CurrentUICulture property for all
        '''    resource lookups using this strongly typed resource class.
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
        
        Friend Shared ReadOnly Property ActionProgram() As String
            Get
                Return ResourceManager.GetString("ActionProgram", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AperturePriority() As String
            Get
                Return ResourceManager.GetString("AperturePriority", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AutoBracket() As String
            Get
                Return ResourceManager.GetString("AutoBracket", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AutoExposure() As String
            Get
                Return ResourceManager.GetString("AutoExposure", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AutoWhiteBalance() As String
            Get
                Return ResourceManager.GetString("AutoWhiteBalance", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Average() As String
            Get
                Return ResourceManager.GetString("Average", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BottomLeft() As String
            Get
                Return ResourceManager.GetString("BottomLeft", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BottomRight() As String
            Get
                Return ResourceManager.GetString("BottomRight", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Centered() As String
            Get
                Return ResourceManager.GetString("Centered", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CenterWeightedAverage() As String
            Get
                Return ResourceManager.GetString("CenterWeightedAverage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Centimeter() As String
            Get
                Return ResourceManager.GetString("Centimeter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CloseView() As String
            Get
                Return ResourceManager.GetString("CloseView", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CloudyWeather() As String
            Get
                Return ResourceManager.GetString("CloudyWeather", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ColorSequentialAreaSensor() As String
            Get
                Return ResourceManager.GetString("ColorSequentialAreaSensor", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ColorSequentialLinearSensor() As String
            Get
                Return ResourceManager.GetString("ColorSequentialLinearSensor", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CoolWhiteFluorescent() As String
            Get
                Return ResourceManager.GetString("CoolWhiteFluorescent", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CoSited() As String
            Get
                Return ResourceManager.GetString("CoSited", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CreativeProgram() As String
            Get
                Return ResourceManager.GetString("CreativeProgram", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CustomProcess() As String
            Get
                Return ResourceManager.GetString("CustomProcess", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property D50() As String
            Get
                Return ResourceManager.GetString("D50", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property D55() As String
            Get
                Return ResourceManager.GetString("D55", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property D65() As String
            Get
                Return ResourceManager.GetString("D65", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property D75() As String
            Get
                Return ResourceManager.GetString("D75", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Daylight() As String
            Get
                Return ResourceManager.GetString("Daylight", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DaylightFluorescent() As String
            Get
                Return ResourceManager.GetString("DaylightFluorescent", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DayWhiteFluorescent() As String
            Get
                Return ResourceManager.GetString("DayWhiteFluorescent", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DifferentialCorrectionApplied() As String
            Get
                Return ResourceManager.GetString("DifferentialCorrectionApplied", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DirectlyPhotographedImage() As String
            Get
                Return ResourceManager.GetString("DirectlyPhotographedImage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DistantView() As String
            Get
                Return ResourceManager.GetString("DistantView", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DSC() As String
            Get
                Return ResourceManager.GetString("DSC", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property East() As String
            Get
                Return ResourceManager.GetString("East", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property eV() As String
            Get
                Return ResourceManager.GetString("eV", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property F() As String
            Get
                Return ResourceManager.GetString("F", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FineWeather() As String
            Get
                Return ResourceManager.GetString("FineWeather", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Flash() As String
            Get
                Return ResourceManager.GetString("Flash", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FlashDidNotFire() As String
            Get
                Return ResourceManager.GetString("FlashDidNotFire", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FlashDidNotFireAutoMode() As String
            Get
                Return ResourceManager.GetString("FlashDidNotFireAutoMode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FlashDidNotFireCompulsoryFlashMode() As String
            Get
                Return ResourceManager.GetString("FlashDidNotFireCompulsoryFlashMode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FlashFired() As String
            Get
                Return ResourceManager.GetString("FlashFired", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FlashFiredAutoMode() As String
            Get
                Return ResourceManager.GetString("FlashFiredAutoMode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FlashFiredAutoModeRedEyeReductionMode() As String
            Get
                Return ResourceManager.GetString("FlashFiredAutoModeRedEyeReductionMode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FlashFiredAutoModeReturnLightDetected() As String
            Get
                Return ResourceManager.GetString("FlashFiredAutoModeReturnLightDetected", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FlashFiredAutoModeReturnLightDetectedRedEyeReductionMode() As String
            Get
                Return ResourceManager.GetString("FlashFiredAutoModeReturnLightDetectedRedEyeReductionMode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FlashFiredAutoModeReturnLightNotDetected() As String
            Get
                Return ResourceManager.GetString("FlashFiredAutoModeReturnLightNotDetected", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FlashFiredAutoModeReturnLightNotDetectedRedEyeReductionMode() As String
            Get
                Return ResourceManager.GetString("FlashFiredAutoModeReturnLightNotDetectedRedEyeReductionMode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FlashFiredCompulsoryFlashMode() As String
            Get
                Return ResourceManager.GetString("FlashFiredCompulsoryFlashMode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FlashFiredCompulsoryFlashModeRedEyeReductionMode() As String
            Get
                Return ResourceManager.GetString("FlashFiredCompulsoryFlashModeRedEyeReductionMode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FlashFiredCompulsoryFlashModeRedEyeReductionModeReturnLightDetected() As String
            Get
                Return ResourceManager.GetString("FlashFiredCompulsoryFlashModeRedEyeReductionModeReturnLightDetected", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FlashFiredCompulsoryFlashModeRedEyeReductionModeReturnLightNotDetected() As String
            Get
                Return ResourceManager.GetString("FlashFiredCompulsoryFlashModeRedEyeReductionModeReturnLightNotDetected", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FlashFiredCompulsoryFlashModeReturnLightDetected() As String
            Get
                Return ResourceManager.GetString("FlashFiredCompulsoryFlashModeReturnLightDetected", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FlashFiredCompulsoryFlashModeReturnLightNotDetected() As String
            Get
                Return ResourceManager.GetString("FlashFiredCompulsoryFlashModeReturnLightNotDetected", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FlashFiredRedEyeReductionMode() As String
            Get
                Return ResourceManager.GetString("FlashFiredRedEyeReductionMode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FlashFiredRedEyeReductionModeReturnLightDetected() As String
            Get
                Return ResourceManager.GetString("FlashFiredRedEyeReductionModeReturnLightDetected", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FlashFiredRedEyeReductionModeReturnLightNotDetected() As String
            Get
                Return ResourceManager.GetString("FlashFiredRedEyeReductionModeReturnLightNotDetected", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FlashpixFormatVersion10() As String
            Get
                Return ResourceManager.GetString("FlashpixFormatVersion10", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Fluorescent() As String
            Get
                Return ResourceManager.GetString("Fluorescent", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Hard() As String
            Get
                Return ResourceManager.GetString("Hard", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HighSaturation() As String
            Get
                Return ResourceManager.GetString("HighSaturation", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Inch() As String
            Get
                Return ResourceManager.GetString("Inch", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Inches() As String
            Get
                Return ResourceManager.GetString("Inches", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ISO() As String
            Get
                Return ResourceManager.GetString("ISO", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ISOStudioTungsten() As String
            Get
                Return ResourceManager.GetString("ISOStudioTungsten", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property JPEGCompression() As String
            Get
                Return ResourceManager.GetString("JPEGCompression", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property KilometersPerHour() As String
            Get
                Return ResourceManager.GetString("KilometersPerHour", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Knots() As String
            Get
                Return ResourceManager.GetString("Knots", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Landscape() As String
            Get
                Return ResourceManager.GetString("Landscape", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LandscapeMode() As String
            Get
                Return ResourceManager.GetString("LandscapeMode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LeftBottom() As String
            Get
                Return ResourceManager.GetString("LeftBottom", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LeftTop() As String
            Get
                Return ResourceManager.GetString("LeftTop", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LowSaturation() As String
            Get
                Return ResourceManager.GetString("LowSaturation", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Macro() As String
            Get
                Return ResourceManager.GetString("Macro", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MagneticDirection() As String
            Get
                Return ResourceManager.GetString("MagneticDirection", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Manual() As String
            Get
                Return ResourceManager.GetString("Manual", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ManualExposure() As String
            Get
                Return ResourceManager.GetString("ManualExposure", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ManualWhiteBalance() As String
            Get
                Return ResourceManager.GetString("ManualWhiteBalance", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MeasurementInProgress() As String
            Get
                Return ResourceManager.GetString("MeasurementInProgress", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MeasurementInteroperability() As String
            Get
                Return ResourceManager.GetString("MeasurementInteroperability", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MeasurementWithoutDifferentialCorrection() As String
            Get
                Return ResourceManager.GetString("MeasurementWithoutDifferentialCorrection", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Meters() As String
            Get
                Return ResourceManager.GetString("Meters", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MilesPerHour() As String
            Get
                Return ResourceManager.GetString("MilesPerHour", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Millimeter() As String
            Get
                Return ResourceManager.GetString("Millimeter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MMPartial() As String
            Get
                Return ResourceManager.GetString("MMPartial", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MultiSpot() As String
            Get
                Return ResourceManager.GetString("MultiSpot", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NightScene() As String
            Get
                Return ResourceManager.GetString("NightScene", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NoFlashFunction() As String
            Get
                Return ResourceManager.GetString("NoFlashFunction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property None() As String
            Get
                Return ResourceManager.GetString("None", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Normal() As String
            Get
                Return ResourceManager.GetString("Normal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NormalProcess() As String
            Get
                Return ResourceManager.GetString("NormalProcess", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NormalProgram() As String
            Get
                Return ResourceManager.GetString("NormalProgram", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property North() As String
            Get
                Return ResourceManager.GetString("North", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NotDefined() As String
            Get
                Return ResourceManager.GetString("NotDefined", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OneChipColorAreaSensor() As String
            Get
                Return ResourceManager.GetString("OneChipColorAreaSensor", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Other() As String
            Get
                Return ResourceManager.GetString("Other", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OtherLightSource() As String
            Get
                Return ResourceManager.GetString("OtherLightSource", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Pattern() As String
            Get
                Return ResourceManager.GetString("Pattern", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Portrait() As String
            Get
                Return ResourceManager.GetString("Portrait", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PortraitMode() As String
            Get
                Return ResourceManager.GetString("PortraitMode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Reserved() As String
            Get
                Return ResourceManager.GetString("Reserved", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RGB() As String
            Get
                Return ResourceManager.GetString("RGB", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RightBottom() As String
            Get
                Return ResourceManager.GetString("RightBottom", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RightTop() As String
            Get
                Return ResourceManager.GetString("RightTop", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SeaLevel() As String
            Get
                Return ResourceManager.GetString("SeaLevel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Second() As String
            Get
                Return ResourceManager.GetString("Second", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Shade() As String
            Get
                Return ResourceManager.GetString("Shade", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ShutterPriority() As String
            Get
                Return ResourceManager.GetString("ShutterPriority", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Soft() As String
            Get
                Return ResourceManager.GetString("Soft", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property South() As String
            Get
                Return ResourceManager.GetString("South", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Spot() As String
            Get
                Return ResourceManager.GetString("Spot", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SRGB() As String
            Get
                Return ResourceManager.GetString("SRGB", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Standard() As String
            Get
                Return ResourceManager.GetString("Standard", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StandardLightA() As String
            Get
                Return ResourceManager.GetString("StandardLightA", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StandardLightB() As String
            Get
                Return ResourceManager.GetString("StandardLightB", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StandardLightC() As String
            Get
                Return ResourceManager.GetString("StandardLightC", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrobeReturnLightDetected() As String
            Get
                Return ResourceManager.GetString("StrobeReturnLightDetected", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrobeReturnLightNotDetected() As String
            Get
                Return ResourceManager.GetString("StrobeReturnLightNotDetected", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ThreeChipColorAreaSensor() As String
            Get
                Return ResourceManager.GetString("ThreeChipColorAreaSensor", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ThreeDimensionalMeasurement() As String
            Get
                Return ResourceManager.GetString("ThreeDimensionalMeasurement", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TopLeft() As String
            Get
                Return ResourceManager.GetString("TopLeft", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TopRight() As String
            Get
                Return ResourceManager.GetString("TopRight", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TrilinearSensor() As String
            Get
                Return ResourceManager.GetString("TrilinearSensor", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TrueDirection() As String
            Get
                Return ResourceManager.GetString("TrueDirection", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Tungsten() As String
            Get
                Return ResourceManager.GetString("Tungsten", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TwoChipColorAreaSensor() As String
            Get
                Return ResourceManager.GetString("TwoChipColorAreaSensor", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TwoDimensionalMeasurement() As String
            Get
                Return ResourceManager.GetString("TwoDimensionalMeasurement", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Uncalibrated() As String
            Get
                Return ResourceManager.GetString("Uncalibrated", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Uncompressed() As String
            Get
                Return ResourceManager.GetString("Uncompressed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Unknown() As String
            Get
                Return ResourceManager.GetString("Unknown", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Version() As String
            Get
                Return ResourceManager.GetString("Version", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property West() As String
            Get
                Return ResourceManager.GetString("West", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WhiteFluorescent() As String
            Get
                Return ResourceManager.GetString("WhiteFluorescent", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property YCbCr() As String
            Get
                Return ResourceManager.GetString("YCbCr", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
