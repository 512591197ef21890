Imports System.Collections.Generic
Imports GALMEZA.Weldarex.AlroTo.Commun

Namespace DAL
  ''' <summary>
  ''' Represents the CodeClassification DAL. Most lookups are scoped by a convention id, and several
  ''' take a flag that excludes specific codes. IsAssociateToClassificationPlan returns its code
  ''' through a ByRef string as well as a Boolean. GetIntervalCodeClass takes a from/to pair of code
  ''' strings and a list of convention ids. Because the from and to codes are both String, swapping
  ''' them still compiles.
  ''' </summary>
  Public Interface ICodeClassificationDAL

#Region "Insert"
    ''' <summary>
    ''' Inserts a new level into the CodeClassification Table
    ''' </summary>
    ''' <param name="newCodeClassification"></param>
    Function InsertCodeClassification(ByVal newCodeClassification As CodeClassification) As CodeClassification

#End Region

#Region "Fetch"
    ''' <summary>
    ''' Retrieves an existing level from the CodeClassification table
    ''' </summary>
    ''' <returns></returns>
    Function FetchCodeClassification(ByVal CodeClassificationID As Long) As CodeClassification
    ''' <summary>
    ''' Retrieves all of the levels from the Organigramme table
    ''' </summary>
    ''' <returns></returns>
    Function FetchCodeClassificationList(ByVal IDConvention As Long) As CodeClassificationList
    ''' <summary>
    ''' Retrieves all of the levels from the Organigramme table
    ''' </summary>
    ''' <returns></returns>
    Function FetchEnfantCodeClassificationList(ByVal IDConvention As Long, ByVal IdParent As Long, Optional ByVal loadOnlyActiveCode As Boolean = False) As CodeClassificationList
    ''' <summary>
    ''' Retrieves the plan de classification intervalle
    ''' </summary>
    ''' <param name="fromCode"></param>
    ''' <param name="toCode"></param>
    ''' <param name="idConvList"></param>
    ''' <returns>List of code class</returns>
    Function GetIntervalCodeClass(ByVal fromCode As String, ByVal toCode As String, ByVal idConvList As List(Of Long)) As List(Of String)
#End Region

#Region "Update"
    ''' <summary>
    ''' Updates an existing CodeClassification in the CodeClassification table
    ''' </summary>
    ''' <param name="objCodeClassification"></param>
    Sub UpdateCodeClassification(ByVal objCodeClassification As CodeClassification)

#End Region

#Region "Delete"
    ''' <summary>
    ''' Removes an existing CodeClassification from the CodeClassification table
    ''' </summary>
    ''' <param name="CodeClassificationId"></param>
    Sub DeleteCodeClassification(ByVal CodeClassificationId As Long)
#End Region
    ''' <summary>
    ''' Remove the CodeClassification with Valide = 0;
    ''' </summary>
    ''' <param name="CodeClassificationId">Node id of CodeClassification</param>
    ''' <returns>Flag indicating if CodeClassification has active child</returns>
    Function CodeAvecDesEnfants(ByVal CodeClassificationId As Long) As Boolean
    ''' <summary>
    ''' Retrieves the nom of code classification from the database
    ''' </summary>
    ''' <param name="code"></param>
    ''' <returns></returns>
    Function FetchNomCodeExistant(ByVal code As String, ByVal codeClassificationId As Long, conventionId As Long) As Boolean
    ''' <summary>
    ''' check the Rule licensed is associated to the CodeClassification
    ''' </summary>
    ''' <param name="idRegle"></param>
    ''' <param name="codeClassification"></param>
    ''' <returns></returns>
    Function IsAssociateToClassificationPlan(ByVal idRegle As Long, ByRef codeClassification As String) As Boolean
    ''' <summary>
    ''' Retrieves the code classification selon la convention et  validite sectionspecifique Liste
    ''' </summary>
    ''' <param name="IDConvention"></param>
    ''' <param name="ExclureSpecifique"></param>
    ''' <returns></returns>
    Function FetchCodeClassListCopyPlan(IDConvention As Long, ByVal ExclureSpecifique As Boolean) As CodeClassificationList
    ''' <summary>
    ''' Retrieves the rules associated to the classification plan
    ''' </summary>
    ''' <param name="CodeClassificationID"></param>
    ''' <returns></returns>
    Function FetchReglesAssociees(ByVal CodeClassificationID As Long) As RegleConservationList
    ''' <summary>
    ''' Gets the id code class
    ''' </summary>
    ''' <param name="CodeClass"></param>
    ''' <param name="idConvention"></param>
    ''' <param name="ExclureSpecifique"></param>
    ''' <returns></returns>
    Function GetIdCodeClassification(ByVal CodeClass As String, ByVal idConvention As Long, ByVal ExclureSpecifique As Boolean) As CodeClassification
    ''' <summary>
    ''' Get code class list by searching text in a type of category
    ''' </summary>
    ''' <param name="typeSearch">Search's type</param>
    ''' <param name="textSearch">Text that is expecting</param>
    ''' <param name="idconvention">Tne convention id </param>
    ''' <returns>Sortable Binding list of code class</returns>
    Function GetCodeClassBy(ByVal typeSearch As String, ByVal textSearch As String, ByVal idconvention As Long) As SortableBindingList(Of CodeClassification)

    ''' <summary>
    ''' Takes a convention id like FetchCodeClassificationList but returns an untyped DataSet.
    ''' Callers depend on the tables and columns the implementation fills.
    ''' </summary>
    Function FetchDatasetOfCodeClassificationList(ByVal IDConvention As Long) As DataSet
    ''' <summary>
    ''' Get code Class list by its convention id
    ''' </summary>
    ''' <param name="IDConvention"></param>
    ''' <returns></returns>
    Function GetCodeClassList(ByVal IDConvention As Long) As CodeClassificationList
    ''' <summary>
    ''' Get code class list by searching text in a type of category
    ''' </summary>
    ''' <param name="typeSearch">Search's type</param>
    ''' <param name="textSearch">Text that is expecting</param>
    ''' <param name="idconvention">Tne convention id </param>
    ''' <returns>Sortable Binding list of code class</returns>
    Function GetCodeClassListBy(ByVal typeSearch As String, ByVal textSearch As String, ByVal idconvention As Long) As CodeClassificationList
    ''' <summary>
    ''' Get all code class for the given convention
    ''' </summary>
    ''' <param name="IDConvention"></param>
    ''' <returns></returns>
    Function GetAllCodeClass(ByVal IDConvention As Long, ByVal exclureSpecifique As Boolean) As List(Of String)

  End Interface
End Namespace
