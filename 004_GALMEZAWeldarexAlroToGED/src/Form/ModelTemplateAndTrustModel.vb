' Declares plain business entities, all deriving from BusinessEntity, for form templates, dynamic
' form controls with their selectable values, and models shared with a set of users. They mostly
' carry data. Their only logic turns a template type into a localized label and builds a bindable
' table of template types. A ModelDynamicControl groups ModelDynamicControlValue items in Values,
' and a TrustModel groups TrustModelUser items in Users; both lists start as Nothing and must be
' assigned before items are added.
Imports GALMEZA.Weldarex.AlroTo.Commun
Namespace Form
   Public Class ModelDynamicControlValue
      Inherits Commun.NewClass.BusinessEntity
      Public Property IdModel As Long = 0
      Public Property ShortDescription As String = String.Empty
      Public Property ShortDescription2 As String = String.Empty
      Public Property Value As String = String.Empty
      Public Property Value2 As String = String.Empty
      ''' <summary>
      ''' Nullable, so Nothing can stand for a value with no disable date.
      ''' </summary>
      Public Property DisableDate As Date?
      ''' <summary>
      ''' Holds Guid.Empty until it is assigned.
      ''' </summary>
      Public Property IdTemp As Guid
   End Class

   Public Class ModelDynamicControl
      Inherits Commun.NewClass.BusinessEntity
      Public Property ControlType As Commun.Enums.ControlTypeEnum = Commun.Enums.ControlTypeEnum.LstValues
      Public Property Label As String = String.Empty
      Public Property Code As String = String.Empty
      Public Property Code2 As String = String.Empty

      Public Property Values As SortableBindingList(Of ModelDynamicControlValue) = Nothing

      ''' <summary>
      ''' Exposes the enum's underlying integer, for consumers that need a number instead of the
      ''' enum.
      ''' </summary>
      Public ReadOnly Property ControlTypeID() As Integer
         Get
            Return DirectCast(ControlType, Integer)
         End Get
      End Property
   End Class

   Public Class ModelTemplate
      Inherits Commun.NewClass.BusinessEntity
      Public Property Title() As String = String.Empty
      Public Property TypeTemplate() As Commun.Enums.TemplateTypeEnum = Commun.Enums.TemplateTypeEnum.Schedule
      Public Property InContinuous() As Boolean = False
      Public Property IDObject() As Long = 0
      Public Property ObjectTitle() As String = String.Empty
      ''' <summary>
      ''' Culture tag given to a new template by default.
      ''' </summary>
      Public Property Language As String = "Fr-CA"
      Public Property UseRtfTitle() As Boolean = False

      Public ReadOnly Property TypeTemplateDescription As String
         Get
            Dim sResult As String = String.Empty
            ' Each listed enum member maps to a resource string. A type not listed leaves the
            ' empty string, and a missing resource key gives Nothing from GetString.
            Select Case TypeTemplate
               Case Commun.Enums.TemplateTypeEnum.Schedule
                  sResult = My.Resources.ModelTemplate.ResourceManager.GetString("TemplateTypeEnumSchedule")
               Case Commun.Enums.TemplateTypeEnum.Diary
                  sResult = My.Resources.ModelTemplate.ResourceManager.GetString("TemplateTypeEnumDiary")
               Case Commun.Enums.TemplateTypeEnum.Resolution
                  sResult = My.Resources.ModelTemplate.ResourceManager.GetString("TemplateTypeEnumResolution")
               Case Commun.Enums.TemplateTypeEnum.PV
                  sResult = My.Resources.ModelTemplate.ResourceManager.GetString("TemplateTypeEnumPV")
               Case Commun.Enums.TemplateTypeEnum.Other
                  sResult = My.Resources.ModelTemplate.ResourceManager.GetString("TemplateTypeEnumOther")
            End Select
            Return sResult
         End Get
      End Property

      Public Shared ReadOnly Property TypeTemplateList(addItemAll As Boolean) As DataTable
         Get
            ' Builds a fresh table on every read, with a text column for display and a value
            ' column for the key.
            Dim dt As New DataTable()
            dt.Columns.Add("text")
            ' Both columns hold strings, since a column added without a type defaults to String.
            ' The integers below are therefore stored as text; for example, Resolution gets the
            ' value "3".
            dt.Columns.Add("value", GetType(String))
            ' The first row is a blank entry with value "0". The five template types follow in the
            ' same order that TypeTemplateDescription checks them, numbered 1 to 5.
            dt.Rows.Add(String.Empty, 0)
            dt.Rows.Add(My.Resources.ModelTemplate.ResourceManager.GetString("TemplateTypeEnumSchedule"), 1)
            dt.Rows.Add(My.Resources.ModelTemplate.ResourceManager.GetString("TemplateTypeEnumDiary"), 2)
            dt.Rows.Add(My.Resources.ModelTemplate.ResourceManager.GetString("TemplateTypeEnumResolution"), 3)
            dt.Rows.Add(My.Resources.ModelTemplate.ResourceManager.GetString("TemplateTypeEnumPV"), 4)
            dt.Rows.Add(My.Resources.ModelTemplate.ResourceManager.GetString("TemplateTypeEnumOther"), 5)
            Return dt
         End Get
      End Property
   End Class

   Public Class TrustModel
      Inherits Commun.NewClass.BusinessEntity
      Private m_IdModel As Long
      Public Property IdModel() As Long
         Get
            Return m_IdModel
         End Get
         Set(ByVal value As Long)
            m_IdModel = value
         End Set
      End Property

      Private m_ModelTitle As String
      Public Property ModelTitle() As String
         Get
            Return m_ModelTitle
         End Get
         Set(ByVal value As String)
            m_ModelTitle = value
         End Set
      End Property

      ''' <summary>
      ''' Starts as Nothing, so a list must be assigned before users can be added.
      ''' </summary>
      Private m_Users As SortableBindingList(Of TrustModelUser) = Nothing
      Public Property Users() As SortableBindingList(Of TrustModelUser)
         Get
            Return m_Users
         End Get
         Set(ByVal value As SortableBindingList(Of TrustModelUser))
            m_Users = value
         End Set
      End Property

      Private m_IdConvention As Long
      Public Property IdConvention() As Long
         Get
            Return m_IdConvention
         End Get
         Set(ByVal value As Long)
            m_IdConvention = value
         End Set
      End Property

      ''' <summary>
      ''' False by default, so a new trust model is not hidden.
      ''' </summary>
      Private m_HideModel As Boolean = False
      Public Property HideModel() As Boolean
         Get
            Return m_HideModel
         End Get
         Set(ByVal value As Boolean)
            m_HideModel = value
         End Set
      End Property
   End Class

   Public Class TrustModelUser
      Inherits Commun.NewClass.BusinessEntity
      Private m_IDs As String
      Public Property IDs() As String
         Get
            Return m_IDs
         End Get
         Set(ByVal value As String)
            m_IDs = value
         End Set
      End Property
      Private m_IdModel As Long
      Public Property IdModel() As Long
         Get
            Return m_IdModel
         End Get
         Set(ByVal value As Long)
            m_IdModel = value
         End Set
      End Property

      Private m_IdUser As Long
      Public Property IdUser() As Long
         Get
            Return m_IdUser
         End Get
         Set(ByVal value As Long)
            m_IdUser = value
         End Set
      End Property

      Private m_IdsUser As String
      Public Property IdsUser() As String
         Get
            Return m_IdsUser
         End Get
         Set(ByVal value As String)
            m_IdsUser = value
         End Set
      End Property

      Private m_NumberSort As Long
      Public Property NumberSort() As Long
         Get
            Return m_NumberSort
         End Get
         Set(ByVal value As Long)
            m_NumberSort = value
         End Set
      End Property

      Private m_UserName As String
      Public Property UserName() As String
         Get
            Return m_UserName
         End Get
         Set(ByVal value As String)
            m_UserName = value
         End Set
      End Property

      Private m_CompleteName As String
      Public Property CompleteName() As String
         Get
            Return m_CompleteName
         End Get
         Set(ByVal value As String)
            m_CompleteName = value
         End Set
      End Property
   End Class
End Namespace
