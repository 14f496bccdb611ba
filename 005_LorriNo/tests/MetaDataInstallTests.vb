' User tables, fields and keys installed from their definitions.
Public Class MetaDataInstallTests
    ''' <summary>Answers the confirmation dialog shown on this thread and keeps the elements it listed.</summary>
    Private Shared Function Answer(r As Windows.Forms.DialogResult, listed As List(Of String)) As Windows.Forms.Timer
        ' A WinForms timer on this thread ticks every 50 ms only while the modal dialog pumps
        ' messages. Setting DialogResult closes the dialog with the chosen answer, and each listed
        ' item is kept as its text plus its first sub-item.
        Dim t As New Windows.Forms.Timer With {.Interval = 50, .Enabled = True}
        AddHandler t.Tick, Sub()
                               For Each f In Windows.Forms.Application.OpenForms.OfType(Of frmConfirmeMetaData).ToList
                                   listed.AddRange(f.lvElts.Items.Cast(Of Windows.Forms.ListViewItem).Select(Function(i) i.Text & " " & i.SubItems(1).Text))
                                   f.DialogResult = r
                               Next
                           End Sub
        Return t
    End Function

    ''' <summary>
    ''' Checks every element the definitions describe: the table description, both valid values in
    ''' order, the field on OCRD and the key.
    ''' </summary>
    Private Shared Sub Installed()
        Assert.Equal("Test", SBOTools.GetUDTDescription("L30"))
        Assert.Equal("A|B|", SBOTools.GetSelect("SELECT group_concat(FldValue, '|') || '|' FROM UFD1 WHERE TableID = '@L30'"))
        Assert.True(SBOTools.UDFExists("OCRD", "L30Ref"))
        Assert.True(SBOTools.IndexExists("@L30", "IKIND"))
    End Sub

    <Fact> Sub CheckInstall_CreatesWhatTheFileDefinesOnceConfirmed()
        Dim f = IO.Path.Combine(TestCompany.Connect(), "L30.o1umd")
        TestCompany.Exec("CREATE TABLE OCRD (CardCode TEXT)")
        ' Each TABLE line is a header naming the columns of the rows that follow it, for OUTB,
        ' CUFD, UFD1, OUKD and UKD1 in turn.
        IO.File.WriteAllLines(f, {"TABLE;TableName;Descr;ObjectType;Archivable", "OUTB;L30;Test;0;N",
            "TABLE;TableID;FieldID;AliasID;Descr;TypeID;EditType;SizeID;EditSize;Dflt;NotNull;RTable", "CUFD;@L30;0;Kind;Type;A;;1;1;;N;", "CUFD;OCRD;1;L30Ref;Réf;A;;20;20;;N;",
            "TABLE;TableID;FieldID;IndexID;FldValue;Descr", "UFD1;@L30;0;0;A;Alpha", "UFD1;@L30;0;1;B;Beta",
            "TABLE;TableName;KeyId;KeyName;UniqueKey", "OUKD;@L30;0;IKIND;N", "TABLE;TableName;KeyId;SubKeyId;ColAlias", "UKD1;@L30;0;0;Kind"})
        ' One form entry is present beforehand, so a count above one means CheckInstall has opened
        ' frmTemoin.
        SBOTools.SBOforms.Add("169")
        Dim listed As New List(Of String)
        ' The witness form is closed from another task, polling every 100 ms, because CheckInstall
        ' blocks this thread.
        Dim closer = Threading.Tasks.Task.Run(Sub()
                                                  Do Until SBOTools.SBOforms.Count > 1
                                                      Threading.Thread.Sleep(100)
                                                  Loop
                                                  SBOTools.SBOforms.Item("frmTemoin").Close()
                                              End Sub)
        ' Disposing the timer at the end of the block stops it from answering later dialogs.
        Using Answer(Windows.Forms.DialogResult.OK, listed)
            Assert.True(SBOTools.CheckInstall(f))
        End Using
        ' Waiting makes sure the witness form was closed before the checks run.
        closer.Wait()
        ' Only the new table and the field on the existing table are listed. The new table's
        ' field, values and key are not listed separately.
        Assert.Equal({"Table L30", "Champs OCRD.L30Ref"}, listed)
        Installed()
        ' Run again with everything in place, there is nothing to install and CheckInstall returns
        ' False.
        Assert.False(SBOTools.CheckInstall(f))
    End Sub

    <Fact> Sub DoWhatToDo_DefinitionsFromMetadataObjectsWithoutConfirmation()
        TestCompany.Connect()
        TestCompany.Exec("CREATE TABLE OCRD (CardCode TEXT)")
        Dim m As New SBOTools.DI.UserMetaDataDefinitionsManager
        Dim ut As SAPbobsCOM.UserTablesMD = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        ut.TableName = "L30" : ut.TableDescription = "Test"
        m.AddDef_UserTableMD(ut)
        Dim uf As SAPbobsCOM.UserFieldsMD = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' ValidValues.Add moves to a new entry, so A and B become two valid values.
        uf.TableName = "@L30" : uf.Name = "Kind" : uf.Size = 1 : uf.ValidValues.Value = "A" : uf.ValidValues.Add() : uf.ValidValues.Value = "B"
        m.AddDef_UserFieldMD(uf)
        uf = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        uf.TableName = "OCRD" : uf.Name = "L30Ref" : uf.Size = 20
        m.AddDef_UserFieldMD(uf)
        Dim uk As SAPbobsCOM.UserKeysMD = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserKeys)
        uk.TableName = "@L30" : uk.KeyName = "IKIND" : uk.Elements.ColumnAlias = "Kind"
        m.AddDef_UserKeysMD(uk)
        ' True means at least one definition is missing from the company.
        Assert.True(m.SearchWhatToDo)
        Using Answer(Windows.Forms.DialogResult.Cancel, New List(Of String))
            ' Cancel makes GetUserConfirmation return False, and the next check shows nothing was
            ' created.
            Assert.False(m.GetUserConfirmation)
        End Using
        Assert.False(SBOTools.UDTExists("L30"))
        ' The False arguments apply the definitions without asking.
        m.DoWhatToDo(False, False)
        Installed()
    End Sub

    <Fact> Sub DoWhatToDo_AFailedCreationTurnsAutoRefreshBackOn()
        TestCompany.Connect()
        Dim m As New SBOTools.DI.UserMetaDataDefinitionsManager
        ' A key on a table that is not there cannot be created.
        Dim uk As SAPbobsCOM.UserKeysMD = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserKeys)
        uk.TableName = "@L30" : uk.KeyName = "IKIND" : uk.Elements.ColumnAlias = "Kind"
        m.AddDef_UserKeysMD(uk)
        Assert.True(m.SearchWhatToDo)
        Assert.ThrowsAny(Of Exception)(Sub() m.DoWhatToDo(False, False))
        ' Metadata auto-refresh is back on even though the creation threw.
        Assert.True(SBOTools.SBOapp.MetadataAutoRefresh)
    End Sub
End Class
