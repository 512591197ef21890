' Holds seven optional date-and-time values as a plain data carrier built on BusinessEntity. Each
' property reads and writes its own private field directly. The setters call nothing on the base
' class and do no validation, so any value, including Nothing, is stored exactly as given.
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass
Public Class EVDAVEL_ExtractionDates : Inherits BusinessEntity

#Region "ATTRIBUTES"

    ''' <summary>
    ''' Each of the seven fields starts without a value, so HasValue tells a date never set apart
    ''' from any real date. Nothing in this class fills them; they stay empty until their setter is
    ''' called.
    ''' </summary>
    Private _Date_Hre_Unite_Admin As Nullable(Of Date)
    Private _Date_Hre_Individu As Nullable(Of Date)
    Private _Date_Hre_Individu_Unite_Admin As Nullable(Of Date)
    Private _Date_Hre_Individu_Fonction As Nullable(Of Date)
    Private _Date_Hre_Dossier As Nullable(Of Date)
    Private _Date_Hre_Document As Nullable(Of Date)
    Private _Date_Hre_Tache As Nullable(Of Date)

#End Region

#Region "ACCESSORS"


    Public Property Date_Hre_Unite_Admin() As Nullable(Of Date)
        Get
            Return _Date_Hre_Unite_Admin
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _Date_Hre_Unite_Admin = Value
        End Set
    End Property


    Public Property Date_Hre_Individu() As Nullable(Of Date)
        Get
            Return _Date_Hre_Individu
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _Date_Hre_Individu = Value
        End Set
    End Property


    Public Property Date_Hre_Individu_Unite_Admin() As Nullable(Of Date)
        Get
            Return _Date_Hre_Individu_Unite_Admin
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _Date_Hre_Individu_Unite_Admin = Value
        End Set
    End Property


    Public Property Date_Hre_Individu_Fonction() As Nullable(Of Date)
        Get
            Return _Date_Hre_Individu_Fonction
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _Date_Hre_Individu_Fonction = Value
        End Set
    End Property


    Public Property Date_Hre_Dossier() As Nullable(Of Date)
        Get
            Return _Date_Hre_Dossier
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _Date_Hre_Dossier = Value
        End Set
    End Property


    Public Property Date_Hre_Document() As Nullable(Of Date)
        Get
            Return _Date_Hre_Document
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _Date_Hre_Document = Value
        End Set
    End Property


    Public Property Date_Hre_Tache() As Nullable(Of Date)
        Get
            Return _Date_Hre_Tache
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _Date_Hre_Tache = Value
        End Set
    End Property


#End Region

End Class
