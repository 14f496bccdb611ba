Imports SAPbouiCOM
Imports System.Text.RegularExpressions

' A form bound to a user table through clsAutoManage, driven by the client's button and menus.
Public Class AutoManageTests
    Private Shared Function Open(pUid As String, Optional pKey As String = "Code") As EvForm
        Return EvForm.Open(pUid, EvForm.Srf(pUid, "L41FORM", "1:4", "tRef:16:Ref", "tCode:16:Code"), "[@L41TAB]", pKey,
            Sub()
                Dim T As SAPbobsCOM.UserTablesMD = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                T.TableName = "L41TAB"
                Assert.Equal(0, T.Add)
                Dim F As SAPbobsCOM.UserFieldsMD = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                F.TableName = "L41TAB" : F.Name = "Ref" : F.EditSize = 20
                Assert.Equal(0, F.Add)
            End Sub)
    End Function

    ' New record (menu 1282), its Ref typed, then the form's button 1.
    Private Shared Sub Add(f As EvForm, pRef As String)
        SBOTools.SBOapp.ActivateMenuItem("1282")
        f.SBOForm.DataSources.UserDataSources.Item("Ref").ValueEx = pRef
        f.SBOForm.Items.Item("1").Click()
    End Sub

    ' Find mode (menu 1281), the key typed, then button 1.
    Private Shared Sub Find(f As EvForm, pItem As String, pVal As String)
        SBOTools.SBOapp.ActivateMenuItem("1281")
        f.SBOForm.Items.Item(pItem).Specific.Value = pVal
        f.SBOForm.Items.Item("1").Click()
    End Sub

    <Fact> Sub AutoManagedForm_SavesLoadsClearsSearchesAndBrowses()
        Dim f = Open("L41A")
        Dim Ds = f.SBOForm.DataSources.UserDataSources
        For Each r In {"A", "B", "C"}
            Add(f, r)
        Next
        Assert.Equal("00000001A00000002B00000003C", SBOTools.GetSelect("SELECT group_concat(Code || U_Ref, '') FROM [@L41TAB]"))
        Assert.Equal(BoFormMode.fm_OK_MODE, f.SBOForm.Mode)
        Assert.False(f.SBOForm.Items.Item("tCode").Enabled)
        ' Browse menus: first, next, last, next wraps to the first, previous wraps to the last.
        Assert.Equal({"A", "B", "C", "A", "C"}, {"1290", "1288", "1291", "1288", "1289"}.Select(Function(m)
                                                                                               SBOTools.SBOapp.ActivateMenuItem(m)
                                                                                               Return Ds.Item("Ref").ValueEx
                                                                                           End Function).ToArray)
        Find(f, "tCode", "00000002")
        Assert.Equal("B", Ds.Item("Ref").ValueEx)
        Assert.Contains("I et_PICKER_CLICKED tCode True", f.Log)
        Assert.StartsWith("SELECT Code, U_Ref FROM [@L41TAB]", SBOTools.GetSelect("SELECT QString FROM OUQR WHERE QName='Search L41FORM'"))
        Assert.Equal("tCode", SBOTools.GetSelect("SELECT ItemID FROM CSHS WHERE FormID='L41FORM'"))
    End Sub

    <Fact> Sub SaveWithoutCode_IsRefusedWithItsMessage_AndLoadNamesTheKeyLookedUp()
        Dim f = Open("L41B")
        f.AutoManage.CodeAuto = False
        Assert.Contains("SBOapp_ItemEvent : Code non renseigné.", EvForm.Out(Sub() Add(f, "A")))
        Assert.Equal(BoFormMode.fm_ADD_MODE, f.SBOForm.Mode)
        Assert.Equal("0", SBOTools.GetSelect("SELECT COUNT(*) FROM [@L41TAB]"))
        ' With no key given, Load takes the form's key, and the error names it.
        f.SBOForm.DataSources.UserDataSources.Item("Code").ValueEx = "00000099"
        Assert.Contains("enregistrement 00000099 :", Assert.ThrowsAny(Of Exception)(Sub() f.AutoManage.Load()).Message)
    End Sub

    <Fact> Sub FormKeyedOnAUserField_SavesFindsAndItsSearchRuns()
        Dim f = Open("L41C", "Ref")
        Add(f, "X1")
        Add(f, "X2")
        Find(f, "tRef", "X1")
        Assert.Equal("00000001", f.SBOForm.DataSources.UserDataSources.Item("Code").ValueEx)
        ' The saved search, run with empty form values, lists the keys.
        Dim Q = SBOTools.GetSelect("SELECT QString FROM OUQR WHERE QName='Search L41FORM'")
        Assert.Equal("X1", SBOTools.GetSelect(Regex.Replace(Q, "\$\[[^\]]*\]", "''")))
    End Sub

    <Fact> Sub SaveStoppedByAnError_RollsBackItsTransaction()
        Dim f = Open("L41D")
        ' Ref as a date data source, given a day that does not exist.
        f.SBOForm.DataSources.UserDataSources.Item("Ref").DataType = BoDataType.dt_DATE
        Assert.Contains("SBOapp_ItemEvent", EvForm.Out(Sub() Add(f, "20240230")))
        Assert.False(SBOTools.SBOcomp.InTransaction)
        Assert.False(SBOTools.InTransaction)
    End Sub
End Class
