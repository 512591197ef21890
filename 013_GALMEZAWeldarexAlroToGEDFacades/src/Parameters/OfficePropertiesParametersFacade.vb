' Turns the document properties of an Office file into metadata instances by matching each
' extracted property against the active Office parameters by name, ignoring case. For every match,
' GetMetadataModal loads the metadata model that the parameter points to, or creates and saves a
' text model when that record does not exist. The parameter is saved again whenever its model id
' changes. MergeAndUpdateMetadataList folds a new instance list into an existing one by name.
' IsOfficeFile tests the file extension against nine Word, PowerPoint and Excel formats.
Imports GALMEZA.Weldarex.AlroTo.Commun.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Namespace Parameters
    Public Class OfficePropertiesParametersFacade
        Inherits GALMEZA.Weldarex.AlroTo.Commun.Facades.Facades(Of GED.DAL.IParametresOfficeDal, OfficePropertiesParameter)

        Private Shared m_logger As Weldarex.AlroTo.Commun.Logger = Weldarex.AlroTo.Commun.LoggingManager.GetLogger()

        Default Public Overrides ReadOnly Property OnGetDal(ByVal session As Weldarex.AlroTo.Commun.DAL.DALSession) As Weldarex.AlroTo.Commun.DAL.IBaseDal(Of OfficePropertiesParameter)
            Get
                ' The DAL is looked up under the key "OfficeParameters". DirectCast throws
                ' InvalidCastException if the factory returns an object of another type.
                Return DirectCast(DALFactory.GetDAL(session, "OfficeParameters"), GED.DAL.IParametresOfficeDal)
            End Get
        End Property

        ''' <summary>
        ''' Number of active Office parameters; callers extract Office properties only when it is above zero.
        ''' </summary>
        Public Function GetNbrActiveMetadataOfficeParameters(ByVal objSession As Weldarex.AlroTo.Commun.DAL.DALSession) As Integer
            ' The base-class DAL is cast to the Office interface, because the count query exists
            ' only there.
            Return CType(Me.CreateDal(objSession), GED.DAL.IParametresOfficeDal).GetNbrActiveMetadataOfficeParameters()
        End Function

        ''' <summary>
        ''' Returns the model referenced by activeParameter.Id_Modal, or a newly saved one when no
        ''' record has that id. Each call may therefore write to the database.
        ''' </summary>
        Public Function GetMetadataModal(objSession As Weldarex.AlroTo.Commun.DAL.DALSession, activeParameter As OfficePropertiesParameter) As ModeleMetadonnee
            Dim modal As ModeleMetadonnee
            Try
                ' Only a missing record falls through to creation. Any other DAL exception
                ' propagates to the caller.
                modal = DirectCast(Weldarex.AlroTo.Commun.GEDEntite.DALFactory.GetDAL(objSession, "metadataModele"), GED.DAL.IMetadataModeleDAL).FetchModeleMetadonnee(activeParameter.Id_Modal)
            Catch m As Weldarex.AlroTo.Commun.DAL.RecordInexistantException
                modal = New GED.ModeleMetadonnee
                modal.Id = 0
                ' The model name is built from the property's display name: spaces become
                ' underscores, and apostrophes and parentheses are dropped. For example, "Author
                ' (s)" becomes "Author_(s)" and then "OFFICE_Author_s".
                modal.Nom = "OFFICE_" & AvailableOfficeProperty.GetAvailableOfficeProperty(activeParameter.Name).DisplayName.Replace(" ", "_").Replace("'", "").Replace("(", "").Replace(")", "")
                ' The new model is a unique, non-mandatory text field applied to files, with size
                ' 0.
                modal.ApplyToFile = True
                modal.Type = GED.MetadataTypes.Texte
                modal.Unique = True
                modal.Obligatoire = "0"
                modal.Taille = 0

                ' The caller then compares modal.Id with the parameter's Id_Modal, so the id held
                ' after this Save is what gets written back to the parameter.
                modal.Save(objSession)
            End Try

            Return modal
        End Function

        ''' <summary>
        ''' Generate Office property instances and associate it to modal metadata 
        ''' </summary>
        ''' <param name="file">File to be acalyzed</param>
        ''' <param name="fileName">Name of file</param>
        Public Function GetOfficeMetadataInstances(objSession As Weldarex.AlroTo.Commun.DAL.DALSession, file As IO.Stream, fileName As String) As InstanceMetadonneeList
            Dim metadataList As InstanceMetadonneeList
            Try
                metadataList = New InstanceMetadonneeList
                ' The extractor implementation is chosen by the factory from the file name, not
                ' from the stream content.
                Dim extractor As IPGOfficePropertiesExtractor = New PGOfficePropertiesExtractorFactory().CreateExtractor(fileName)

                ' Get all active Office properties
                Dim activeParameters As List(Of OfficePropertiesParameter) = New List(Of OfficePropertiesParameter)()
                ' The same "OfficeParameters" DAL is fetched here directly. It is used both to
                ' read the active parameters and to save updated model links.
                Dim DAL As Weldarex.AlroTo.GED.DAL.IParametresOfficeDal = DirectCast(Weldarex.AlroTo.Commun.GEDEntite.DALFactory.GetDAL(objSession, "OfficeParameters"), GED.DAL.IParametresOfficeDal)
                activeParameters = DAL.FetchAllActiveMetadataOfficeParameters()

                ' Get all Office properties
                Dim officeProperties As List(Of OfficeProperty) = extractor.ExtractAllProperties(file)

                ' Because of the Exit For below, each extracted property yields at most one
                ' instance, taken from the first parameter whose name matches.
                For Each currentOfficeProperty In officeProperties
                    ' Ignore empty office properties
                    If Not String.IsNullOrEmpty(currentOfficeProperty.Value.Trim()) Then
                        ' For each office property, look for active metadata property and associate it with modal metadata
                        For Each activeParameter In activeParameters
                            If activeParameter.Name.Equals(currentOfficeProperty.Name, StringComparison.InvariantCultureIgnoreCase) Then

                                Dim modal As ModeleMetadonnee = GetMetadataModal(objSession, activeParameter)
                                ' Example: a parameter whose Id_Modal is 12, where record 12 no
                                ' longer exists, gets a freshly created model. The parameter is
                                ' then saved with that model's id.
                                If Not activeParameter.Id_Modal = modal.Id Then
                                    activeParameter.Id_Modal = modal.Id
                                    DAL.Save(activeParameter)
                                End If

                                Dim metadataInstance As InstanceMetadonnee = modal.CreerMetadataInstance
                                ' The new instance takes the model's definition and the raw
                                ' property value.
                                metadataInstance.Valeur = currentOfficeProperty.Value
                                metadataList.Add(metadataInstance)
                                Exit For
                            End If
                        Next
                    End If

                Next
                Return metadataList
            Catch ex As InvalidCastException
                Return New InstanceMetadonneeList
            End Try
        End Function

        ''' <summary>
        ''' Mutates and returns oldList. Names are compared case-sensitively and ordinally. Every
        ''' old entry with a matching name takes the new value, and unmatched new entries are
        ''' appended. Example: old {A=1, B=2} with new {B=3, C=4} gives {A=1, B=3, C=4}.
        ''' </summary>
        Public Function MergeAndUpdateMetadataList(ByVal oldList As InstanceMetadonneeList, ByVal newList As InstanceMetadonneeList) As InstanceMetadonneeList

            For Each newMetadata As InstanceMetadonnee In newList
                Dim add As Boolean = True
                For Each oldMetadata As InstanceMetadonnee In oldList
                    If String.Equals(newMetadata.Nom, oldMetadata.Nom) Then
                        oldMetadata.Valeur = newMetadata.Valeur
                        add = False
                    End If
                Next
                If add Then
                    oldList.Add(newMetadata)
                End If
            Next
            Return oldList
        End Function

        Public Function IsOfficeFile(ByVal fileName As String) As Boolean

            ' The extension is lower-cased before matching. A name with no dot yields "", which
            ' returns False.
            Select Case GetExtension(fileName).ToLower
                Case "doc", "docx", "docm", _
                    "ppt", "pptx", "pptm", _
                    "xls", "xlsx", "xlsm"
                    Return True
                Case Else
                    Return False
            End Select

        End Function

        Private Function GetExtension(ByVal mFileName As String) As String
            Dim res As String = ""
            If Not String.IsNullOrEmpty(mFileName) AndAlso mFileName.Contains(".") Then
                ' Takes the text after the last dot: "plan.v2.DOCX" gives "DOCX", and "name."
                ' gives "".
                res = mFileName.Substring((mFileName.LastIndexOf(".") + 1), mFileName.Length - (mFileName.LastIndexOf(".") + 1))
            End If
            Return res
        End Function

    End Class
End Namespace
