' Circulation for DossierPhysique records: the base Save and Delete reach the data layer through
' the DossierPhysiqueCirculation DAL key, and IdDossierPhysique reads and writes the same
' protected m_idType behind IdType.
Imports Microsoft.VisualBasic
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Public Class DossierPhysiqueCirculation
    Inherits Circulation
    Public Sub New()
    End Sub
    Protected Overrides Function GetDAL(ByVal objSession As DALSession) As DAL.ICirculationDAL
        Return CType(DALFactory.GetDAL(objSession, "DossierPhysiqueCirculation"), DAL.ICirculationDAL)
    End Function

    Public Property IdDossierPhysique() As Long
        Get
            Return Me.m_idType
        End Get
        Set(ByVal Value As Long)
            Me.m_idType = Value
        End Set
    End Property

End Class
