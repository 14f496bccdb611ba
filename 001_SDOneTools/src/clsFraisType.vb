' Names the fee-type user table, though no member here acts on it.
Imports SAPbouiCOM


Public Class clsFraisType

#Region "Table Definition"
    Private Const TableName As String = "@IXVINOR_FRAISTYPE"
    Private Const TableNameForSQL As String = """@IXVINOR_FRAISTYPE"""

#End Region


End Class
