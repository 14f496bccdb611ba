' A program whose folder lacks QualeLia.dll loads it as an extension from another folder holding QualeLia.dll and QualeLia.ver.xml;
' a right-click on a document line opens SYMETIX_frmupdl, whose OK gives the new value to the line and to its linked lines.
Public Class LoadExtensionTests
    <Fact> Sub LoadExtension_CopiesLoadsAndInitialisesClsUpdateLinesDocs_WhoseRightClickUpdatesALineAndItsLinks()
        Dim Tmp = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Path.GetRandomFileName)).FullName
        Environment.SetEnvironmentVariable("B1STUB_SERVER", Tmp)
        Environment.SetEnvironmentVariable("B1STUB_COMPANYDB", "SBOQ1")
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Tmp) ' the user's application data: the local folders
        Assert.True(SBOTools.Connect(), SBOTools.LastErrorString)
        SBOTools.SBOcomp.UseTrusted = True
        Dim Prog = Directory.CreateDirectory(Path.Combine(Tmp, "Prog")).FullName
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/bin/Debug/net48/QualeLia.dll"), Path.Combine(Prog, "QualeLia.dll")) ' QualeLia's own build
        Dim Deps = {"LorriNo.dll", "ObsaTix.dll", "Interop.SAPbobsCOM.dll", "Interop.SAPbouiCOM.dll", "ADODB.dll", "System.Resources.Extensions.dll", "System.Memory.dll", "System.Buffers.dll", "System.Runtime.CompilerServices.Unsafe.dll", "System.Numerics.Vectors.dll"}
        Dim Ver = <Extension><Version>1.0</Version><FilesDependencies><%= From d In Deps Select <File><%= d %></File> %></FilesDependencies></Extension>
        Ver.Save(Path.Combine(Prog, "QualeLia.ver.xml"))
        Dim Logo = Path.Combine(Path.GetTempPath, "SYMETIX_UPDDOCLINES", "LogoRightClick.jpg")
        File.Delete(Logo)

        Dim Ext = SBOTools.LoadExtension("QualeLia", "clsUpdateLinesDocs", "Q1Host", Prog)

        Assert.True(Runtime.Remoting.RemotingServices.IsTransparentProxy(Ext))
        Assert.Equal("QualeLia.clsUpdateLinesDocs", Ext.GetType.FullName)
        Assert.Equal("Q1Host", Ext.AppName)
        Assert.Equal(Prog, Ext.DefaultDirectory)
        For Each Folder In {"Shared", "Q1Host"}
            Assert.True(File.Exists(Path.Combine(Tmp, "ZalteRen", Folder, "QualeLia", "QualeLia.dll")), Folder)
            Assert.True(File.Exists(Path.Combine(Tmp, "ZalteRen", Folder, "QualeLia", "LorriNo.dll")), Folder)
        Next
        Assert.True(File.Exists(Logo))

        ' Quotation 101 (line 2: quantity 8) -> order 201 (quantity 5) -> delivery 301 -> invoice 401, two lines each.
        Dim Rs As SAPbobsCOM.Recordset = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        For Each t In {"QUT", "RDR", "DLN", "RDN", "INV", "RIN"}
            Rs.DoQuery($"CREATE TABLE O{t} (DocEntry INTEGER, DocNum INTEGER)")
            Rs.DoQuery($"CREATE TABLE {t}1 (DocEntry INTEGER, LineNum INTEGER, VisOrder INTEGER, ObjType INTEGER, BaseType INTEGER, BaseEntry INTEGER, BaseLine INTEGER, Quantity REAL, FreeTxt)")
        Next
        Dim Chain = {"QUT", "RDR", "DLN", "INV"}, Types = {23, 17, 15, 13}
        For i = 0 To 3
            Rs.DoQuery($"INSERT INTO O{Chain(i)} VALUES (1, {101 + 100 * i})")
            Dim Base = If(i = 0, -1, Types(i - 1))
            Rs.DoQuery($"INSERT INTO {Chain(i)}1 VALUES (1, 0, 0, {Types(i)}, {Base}, 1, 0, 5, ''), (1, 1, 1, {Types(i)}, {Base}, 1, 1, {If(i = 0, 8, 5)}, '')")
        Next
        Dim Values = Function() String.Join(",", From t In Chain, l In {0, 1} Select SBOTools.GetSelect($"SELECT FreeTxt FROM {t}1 WHERE LineNum={l}"))
        ' The client shows delivery 301: its lines in matrix 38, column 163 bound to DLN1.FreeTxt.
        SBOTools.SBOapp.LoadBatchActions((<Application><forms><action type="add"><form uid="DLN" FormType="140">
                                              <datasources><dbdatasources><action type="add"><datasource tablename="ODLN"/><datasource tablename="DLN1"/></action></dbdatasources></datasources>
                                              <items><action type="add"><item uid="1" type="4"/><item uid="8" type="16"><specific><databind databound="1" table="ODLN" alias="DocNum"/></specific></item>
                                                  <item uid="38" type="127"><specific><columns><action type="add"><column uid="163"><databind databound="1" table="DLN1" alias="FreeTxt"/></column></action></columns></specific></item>
                                              </action></items></form></action></forms></Application>).ToString)
        Dim Dln = SBOTools.SBOapp.Forms.Item("DLN")
        Dln.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
        Dln.Items.Item("8").Specific.Value = "301"
        Dln.Items.Item("1").Click()
        Dim Said As New StringWriter, Out = Console.Out
        Console.SetOut(Said)

        ' Right-click on a line, the menu entry, a new value, then OK or Cancel.
        Dim Change = Sub(Row As Integer, Value As String, Button As String)
                         Dln.Items.Item("38").Click(True, "163", Row, "SYMETIX_UPDL")
                         Dim Upd = SBOTools.SBOapp.Forms.Item("SYMETIX_frmupdl")
                         Assert.Equal("FreeTxt", Upd.Items.Item("lChamp").Specific.Caption)
                         Upd.Items.Item("tValeur").Specific.Value = Value
                         Upd.Items.Item(Button).Click()
                     End Sub
        ' Line 1: the lines it comes from and the line made from it have its quantity and take the value.
        Change(1, "Urgent", "1")
        Assert.Equal("Urgent,,Urgent,,Urgent,,Urgent,", Values())
        ' Line 2: the quotation's line has another quantity (8, not 5): listed and left alone.
        Change(2, "L'urgent", "1")
        Assert.Equal("Urgent,,Urgent,L'urgent,Urgent,L'urgent,Urgent,L'urgent", Values())
        Assert.Contains("Devis client n° 101(Ligne 2)", Said.ToString)
        Assert.Contains("""EXEC""", Said.ToString) ' CommitUpdatedDoc's procedure: SQL Server only
        Assert.Equal(1, SBOTools.SBOapp.Forms.Count)
        Assert.False(SBOTools.SBOapp.Menus.Exists("SYMETIX_UPDL"))

        ' Cancel changes nothing.
        Change(1, "Autre", "2")
        Console.SetOut(Out)
        Assert.Equal("Urgent,,Urgent,L'urgent,Urgent,L'urgent,Urgent,L'urgent", Values())
        Assert.Equal(1, SBOTools.SBOapp.Forms.Count)
    End Sub
End Class
