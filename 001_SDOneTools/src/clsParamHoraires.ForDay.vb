Partial Public Class clsParamHoraires

    ''' <summary>
    ''' Charge la ligne des horaires du jour donné (U_Jour, par exemple "Lun"). Sans ligne pour ce
    ''' jour, seul Jour est renseigné.
    ''' </summary>
    Public Sub New(ByVal pJour As String)
        Jour = pJour
        Dim oRs As SAPbobsCOM.Recordset = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRs.DoQuery("SELECT ""Code"", ""Name"", ""U_Jour"", ""U_HeureDebut"", ""U_HeureFin"", ""U_Trajet"", ""U_Pause"", ""U_Effectif"" FROM " & TableNameForSQL)
        While Not oRs.EoF
            If oRs.Fields.Item("U_Jour").Value.ToString = pJour Then
                Code = oRs.Fields.Item("Code").Value
                Name = oRs.Fields.Item("Name").Value
                HeureDebut = oRs.Fields.Item("U_HeureDebut").Value
                HeureFin = oRs.Fields.Item("U_HeureFin").Value
                Trajet = oRs.Fields.Item("U_Trajet").Value
                Pause = oRs.Fields.Item("U_Pause").Value
                Effectif = oRs.Fields.Item("U_Effectif").Value
                Exit While
            End If
            oRs.MoveNext()
        End While
        ObsaTix.Objets.ReleaseComObject(oRs)
    End Sub

End Class
