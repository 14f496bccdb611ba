' Describes one day's working-hours parameters for the hours user table: start and end hour,
' travel, break and effective time, keyed by a three-letter day code. The DayOfWeek constructor
' converts the day through GetStrJourForParamsHoraires and passes the code to the constructor that
' takes a string.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports LorriNo.SBOTools
Partial Public Class clsParamHoraires

#Region "Table Definition"
    Private Const TableName As String = "@IXVINOR_PARAMHORAIRES"
    Private Const TableNameForSQL As String = """@IXVINOR_PARAMHORAIRES"""

#End Region

    Public Code As String
    Public Name As String
    Public Jour As String
    Public HeureDebut As Integer
    Public HeureFin As Integer
    Public Trajet As Double
    Public Pause As Double
    Public Effectif As Double

    ''' <summary>
    ''' Counts the rows in the table. An empty result becomes "0" before the implicit conversion to
    ''' Integer.
    ''' </summary>
    Public Shared ReadOnly Property Count As Integer
        Get
            Dim _Count As String = GetSelect("SELECT COUNT(*) FROM " & TableNameForSQL)
            If _Count = "" Then _Count = "0"
            Return _Count
        End Get
    End Property

    Public Sub New(ByVal pDayOfWeek As DayOfWeek)
        Me.New(clsParamHoraires.GetStrJourForParamsHoraires(pDayOfWeek))
    End Sub

    ''' <summary>
    ''' Maps each DayOfWeek to its three-letter French code; for example, Wednesday gives "Mer". Any
    ''' value outside the seven days returns an empty string.
    ''' </summary>
    Public Shared Function GetStrJourForParamsHoraires(ByVal pDayOfWeek As DayOfWeek) As String
        Dim Jour As String = ""
        Select Case pDayOfWeek
            Case DayOfWeek.Monday
                Jour = "Lun"
            Case DayOfWeek.Tuesday
                Jour = "Mar"
            Case DayOfWeek.Wednesday
                Jour = "Mer"
            Case DayOfWeek.Thursday
                Jour = "Jeu"
            Case DayOfWeek.Friday
                Jour = "Ven"
            Case DayOfWeek.Saturday
                Jour = "Sam"
            Case DayOfWeek.Sunday
                Jour = "Dim"
        End Select
        Return Jour
    End Function
End Class
