Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.GEDEntite

Namespace Interfaces.Objects
    Public Interface IDeclassementFacade

        ''' <summary>
        ''' The caller supplies the DALSession, so the work runs inside whatever session the caller
        ''' holds.
        ''' </summary>
        Sub Prolonger1anDateTransfert(id As Long, objSession As DALSession)

        ''' <summary>
        ''' idNewRepetitiveFolder is ByRef, so an implementation can hand a folder id back through
        ''' it; DeclasserSemiActive has neither this output nor a user argument.
        ''' </summary>
        Sub DeclasserActive(id As Long, type As GEDObjetTypes, dateDeclass As Date, objSession As DALSession, locationToCopy As LocalisationDeBase, containerToCopy As String, user As String, ByRef idNewRepetitiveFolder As Long, clearTextMsg As String, descrDownGrade As String)

        Sub DeclasserSemiActive(id As Long, type As GEDObjetTypes, dateDeclass As Date, objSession As DALSession, locationToCopy As LocalisationDeBase, containerToCopy As String, clearTextMsg As String)

        ''' <summary>
        ''' The caller supplies the target EtatsCalendrier value rather than the implementation
        ''' choosing it.
        ''' </summary>
        Sub UndoDowngradeObject(id As Long, newState As GALMEZA.Weldarex.AlroTo.Commun.EtatsCalendrier, objSession As DALSession)

    End Interface
End Namespace
