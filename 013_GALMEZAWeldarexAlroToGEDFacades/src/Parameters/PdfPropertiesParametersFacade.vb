' Builds metadata instances from the properties of a PDF file. The PDF properties are read through
' the Aspose-based converter and matched by name, ignoring case, against the active PDF
' parameters. For every match, GetMetadataModal loads the referenced metadata model, or creates
' and saves a "PDF_" text model when the record does not exist, and the parameter is saved again
' if its model id changed. Unlike the Office path, empty values are not filtered out.
' MergeAndUpdateMetadataList merges a new instance list into an existing one by name.
Imports GALMEZA.Weldarex.AlroTo.Commun.Facades
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.ConversionWithAspose


Namespace Parameters
    Public Class PdfPropertiesParametersFacade
        Inherits GALMEZA.Weldarex.AlroTo.Commun.Facades.Facades(Of GED.DAL.IParametresPdfDal, PdfPropertiesParameter)

        Private Shared m_logger As Weldarex.AlroTo.Commun.Logger = Weldarex.AlroTo.Commun.LoggingManager.GetLogger()

        Default Public Overrides ReadOnly Property OnGetDal(ByVal session As Weldarex.AlroTo.Commun.DAL.DALSession) As Weldarex.AlroTo.Commun.DAL.IBaseDal(Of PdfPropertiesParameter)
            Get
                ' The DAL is resolved under the key "PdfParameters". A mismatched type makes
                ' DirectCast throw.
                Return DirectCast(DALFactory.GetDAL(session, "PdfParameters"), GED.DAL.IParametresPdfDal)
            End Get
        End Property

        ''' <summary>
        ''' Number of active Pdf parameters; callers extract Pdf properties only when it is above zero.
        ''' </summary>
        Public Function GetNbrActiveMetadataPdfParameters(ByVal objSession As Weldarex.AlroTo.Commun.DAL.DALSession) As Integer
            ' The base-class DAL is cast to the PDF interface to reach the count query.
            Return CType(Me.CreateDal(objSession), GED.DAL.IParametresPdfDal).GetNbrActiveMetadataPdfParameters()
        End Function

        ''' <summary>
        ''' Generate Pdf property instances and associate it to modal metadata 
        ''' </summary>
        ''' <param name="file">File to be acalyzed</param>
        ''' <param name="fileName">Name of file</param>
        Public Function GetPdfMetadataInstances(objSession As Weldarex.AlroTo.Commun.DAL.DALSession, file As IO.Stream, fileName As String) As InstanceMetadonneeList
            Dim metadataList As InstanceMetadonneeList
            ' Any exception from the DAL, the conversion or a model save is logged and returns an
            ' empty list, so the file is still stored, without these metadata.
            Try
                metadataList = New InstanceMetadonneeList

                ' Get all active Pdf properties
                Dim activeParameters As List(Of PdfPropertiesParameter) = New List(Of PdfPropertiesParameter)()
                ' This one DAL instance serves both the fetch of active parameters and the saves
                ' of updated model links inside the loop.
                Dim DAL As Weldarex.AlroTo.GED.DAL.IParametresPdfDal = DirectCast(Weldarex.AlroTo.Commun.GEDEntite.DALFactory.GetDAL(objSession, "PdfParameters"), GED.DAL.IParametresPdfDal)
                activeParameters = DAL.FetchAllActiveMetadataPdfParameters()

                ' Get all Pdf properties
                Dim converter As ConversionWithAspose.ConversionWithAspose = New ConversionWithAspose.ConversionWithAspose()
                ' The stream is handed to the converter as is. Any failure in reading it ends in
                ' the catch below.
                Dim pdfProperties As List(Of GED.PdfProperty) = converter.GetPdfMetadaInstances(file)

                ' Every property is kept whatever its value, including empty strings, provided a
                ' parameter name matches.
                For Each currentPdfProperty In pdfProperties
                    ' For each pdf property, look for active metadata property and associate it with modal metadata
                    For Each activeParameter In activeParameters
                        ' Names match ignoring case under the invariant culture. Exit For stops at
                        ' the first matching parameter, so each property yields at most one
                        ' instance.
                        If activeParameter.Name.Equals(currentPdfProperty.Name, StringComparison.InvariantCultureIgnoreCase) Then

                            Dim modal As ModeleMetadonnee = GetMetadataModal(objSession, activeParameter)
                            ' The parameter is written back only when the model id differs, for
                            ' example when a missing model was just recreated under a new id.
                            If Not activeParameter.Id_Modal = modal.Id Then
                                activeParameter.Id_Modal = modal.Id
                                DAL.Save(activeParameter)
                            End If

                            Dim metadataInstance As InstanceMetadonnee = modal.CreerMetadataInstance
                            metadataInstance.Valeur = currentPdfProperty.Value
                            metadataList.Add(metadataInstance)
                            Exit For
                        End If
                    Next
                Next
                Return metadataList
            Catch ex As Exception
                ' The file name is included in the log entry. The exception is not rethrown, so
                ' callers cannot distinguish a failure from a PDF with no matching properties.
                m_logger.Error("Erreur à la lecture des métadonnées PDF du fichier " & fileName, ex)
                Return New InstanceMetadonneeList
            End Try
        End Function

        ''' <summary>
        ''' Loads the model referenced by activeParameter.Id_Modal. Only when that record is missing
        ''' does it build a new model and save it before returning it.
        ''' </summary>
        Public Function GetMetadataModal(objSession As Weldarex.AlroTo.Commun.DAL.DALSession, activeParameter As PdfPropertiesParameter) As ModeleMetadonnee
            Dim modal As ModeleMetadonnee
            Try
                modal = DirectCast(Weldarex.AlroTo.Commun.GEDEntite.DALFactory.GetDAL(objSession, "metadataModele"), GED.DAL.IMetadataModeleDAL).FetchModeleMetadonnee(activeParameter.Id_Modal)
            Catch m As Weldarex.AlroTo.Commun.DAL.RecordInexistantException
                modal = New GED.ModeleMetadonnee
                modal.Id = 0
                ' Here the name is "PDF_" followed directly by the lookup result, with no
                ' character clean-up, unlike the Office naming.
                modal.Nom = "PDF_" & AvailablePdfProperty.GetAvailableOfficeProperty(activeParameter.Name)
                ' Every listed ApplyTo target is set to False, and ApplyToFile is left at whatever
                ' the new model defaults to.
                modal.ApplyToContSummary = False
                modal.ApplyToEmail = False
                modal.ApplyToFolder = False
                modal.ApplyToImdFolder = False
                modal.ApplyToPhysDoc = False
                modal.ApplyToPhysDoss = False
                modal.ApplyToTask = False
                modal.ApplyToUrl = False
                modal.Type = GED.MetadataTypes.Texte
                modal.Unique = True
                modal.Obligatoire = "0"
                modal.Taille = 0

                ' The Save happens inside the catch. If it fails, that exception reaches
                ' GetPdfMetadataInstances, which logs it and returns an empty list.
                modal.Save(objSession)
            End Try

            Return modal
        End Function

        ''' <summary>
        ''' Same merge as in the Office facade: oldList is mutated and returned, entries are matched
        ''' by case-sensitive name, and new names are appended.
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

        Private Function GetExtension(ByVal mFileName As String) As String
            Dim res As String = ""
            If Not String.IsNullOrEmpty(mFileName) AndAlso mFileName.Contains(".") Then
                res = mFileName.Substring((mFileName.LastIndexOf(".") + 1), mFileName.Length - (mFileName.LastIndexOf(".") + 1))
            End If
            Return res
        End Function

    End Class
End Namespace
