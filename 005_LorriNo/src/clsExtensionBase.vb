''' <summary>
''' Base des extensions chargées par SBOTools.LoadExtension dans leur propre AppDomain.
''' </summary>
Public Class clsExtensionBase
    Inherits MarshalByRefObject

    Public AppName As String
    Public DefaultDirectory As String

    ''' <summary>
    ''' Donne à l'extension l'application et la société B1 de l'appelant (SBOTools de son domaine).
    ''' </summary>
    Public Overridable Sub init(ByVal pApp As SAPbouiCOM.Application, ByVal pComp As SAPbobsCOM.Company)
        SBOTools.SBOapp = pApp
        SBOTools.SBOcomp = pComp
    End Sub
End Class
