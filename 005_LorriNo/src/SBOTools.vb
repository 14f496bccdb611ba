' Shared helper layer for a Business One add-on: it connects to the UI and DI APIs, creates the
' log tables and an archiving procedure, writes log lines to a file and the database, and wraps DI
' transactions. AddLog formats a message, writes the file line at once and queues an INSERT in
' logs. FlushLog runs that queue, either straight away when the DI company has no open transaction
' or from EndTransaction once it has closed one. StartTransaction snapshots two backup collections
' that EndTransaction restores on rollback. Members that touch SBOcomp need Connect to have set
' it, and IsB1HVersion picks the SQL dialect throughout.
Imports ObsaTix

Partial Public Class SBOTools

    ''' <summary>
    ''' Chooses between two SQL dialects: False uses bracketed names, sysobjects and T-SQL batches
    ''' that number rows themselves; True uses quoted upper-case names, SYS.OBJECTS, SQLScript, and
    ''' an explicit table lock and COMMIT in FlushLog.
    ''' </summary>
    Public Shared IsB1HVersion As Boolean

    ''' <summary>
    ''' Set by Connect and ConnectOnlyUI; StatusBarSetText, SetMessageBox and the alert toggling in
    ''' the transaction methods skip their UI work when it is Nothing.
    ''' </summary>
    Public Shared WithEvents SBOapp As SAPbouiCOM.Application
    ''' <summary>
    ''' Set by Connect, or to Nothing by ConnectOnlyUI; InitLogTable, the database part of AddLog,
    ''' FlushLog and the transaction methods all dereference it.
    ''' </summary>
    Public Shared WithEvents SBOcomp As SAPbobsCOM.Company
    Public Shared SBOforms As SAPbouiCOM.Forms

    ''' <summary>
    ''' Filled by Connect and ConnectOnlyUI only on failure and never reset on success, so they
    ''' describe the most recent failed attempt.
    ''' </summary>
    Public Shared LastErrorNum As Integer
    Public Shared LastErrorString As String
    Public Shared LastErrorSource As String


    Public Shared LogFile As String
    ''' <summary>
    ''' Decides which status bar messages StatusBarSetText also sends to AddLog; LogNone disables
    ''' that path.
    ''' </summary>
    Public Shared LogAutoType As SBOTools.EnumLogType
    Public Shared LogInDB As Boolean
    Public Shared LogInFile As Boolean
    ''' <summary>
    ''' AddLog drops any message whose level is greater than this. With LogLevel 3, levels 0 to 3
    ''' are kept and the level 5 "Début de transaction" line is dropped. Until it is assigned it is
    ''' 0, so only level 0 and below pass.
    ''' </summary>
    Public Shared LogLevel As Integer


    Public Shared colBackupLinkServiceContract As Collection
    ''' <summary>
    ''' Snapshot taken by StartTransaction and copied back into colBackupLinkServiceContract when
    ''' EndTransaction rolls back.
    ''' </summary>
    Private Shared SAVcolBackupLinkServiceContract As Collection
    ''' <summary>
    ''' This add-on flag is kept apart from SBOcomp.InTransaction: StartTransaction throws if it is
    ''' already set, and EndTransaction throws if it is not.
    ''' </summary>
    Public Shared InTransaction As Boolean ' Indique si les fonctions d'AddOn doivent ouvrir des transactions ou non (eviter les imbrications)
    Public Shared colBackupLinkCustomerEquipmentCard As Collection
    Private Shared SAVcolBackupLinkCustomerEquipmentCard As Collection

    ''' <summary>
    ''' Queue of SQL INSERT texts waiting for FlushLog; it is cleared only after a flush finishes
    ''' its loop and commit without throwing.
    ''' </summary>
    Public Shared logs As New Collection

    ''' <summary>
    ''' Creates each log table and its fields only when UDTExists reports the table missing. It
    ''' returns False at the first Add that fails, leaving what was already created in place.
    ''' Because the check is per table, a table created on a run that later stopped on a field is
    ''' skipped whole on the next run. It then makes sure the archive procedure exists. It returns
    ''' True only when every step got through.
    ''' </summary>
    Public Shared Function InitLogTable() As Boolean
        Dim i As Integer
        Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
        Dim oUserTablesMD As SAPbobsCOM.UserTablesMD
        Dim sql As String

        ' Both tables get the same columns in the same order, which the archive procedure's
        ' "insert ... select *" depends on.
        For Each TableName As String In {"IXVINOR_SBOTLog", "IXVINOR_SBOTLogArc"}
            If Not UDTExists(TableName) Then
                oUserTablesMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                oUserTablesMD.TableName = TableName
                oUserTablesMD.TableDescription = "Logs IXVINOR_SBOTools"
                oUserTablesMD.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
                ' Add returns 0 on success; any other code ends the method with False.
                i = oUserTablesMD.Add()
                ' The metadata object is released right after Add and before the result is
                ' checked, so an early Return does not leave it held.
                ObsaTix.Objets.ReleaseComObject(oUserTablesMD)
                If i <> 0 Then
                    Return False
                End If

                oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = TableName
                ' Kept as text rather than a date column. AddLog writes it as "yyyy-MM-dd
                ' HH:mm:ss", a format whose text order matches time order, and the archive
                ' procedure compares it against a date value.
                oUserFieldsMD.Name = "DateTime"
                oUserFieldsMD.Description = "Date et heure"
                oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUserFieldsMD.EditSize = 50
                i = oUserFieldsMD.Add()
                ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
                If i <> 0 Then Return False

                oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = TableName
                oUserFieldsMD.Name = "Login"
                oUserFieldsMD.Description = "Login SBO"
                oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUserFieldsMD.EditSize = 30
                i = oUserFieldsMD.Add()
                ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
                If i <> 0 Then Return False

                oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = TableName
                oUserFieldsMD.Name = "UserName"
                oUserFieldsMD.Description = "Utilisateur Win"
                oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUserFieldsMD.EditSize = 100
                i = oUserFieldsMD.Add()
                ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
                If i <> 0 Then Return False


                oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = TableName
                oUserFieldsMD.Name = "HostName"
                oUserFieldsMD.Description = "Poste"
                oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUserFieldsMD.EditSize = 100
                i = oUserFieldsMD.Add()
                ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
                If i <> 0 Then Return False


                oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = TableName
                oUserFieldsMD.Name = "Details"
                oUserFieldsMD.Description = "Details"
                ' Memo type so the full formatted message from AddLog fits without a size limit.
                oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Memo
                i = oUserFieldsMD.Add()
                ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
                If i <> 0 Then Return False
                oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

                oUserFieldsMD.TableName = TableName
                oUserFieldsMD.Name = "Level"
                oUserFieldsMD.Description = "Level"
                oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
                i = oUserFieldsMD.Add()
                ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
                If i <> 0 Then Return False

                oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = TableName
                oUserFieldsMD.Name = "TypeSBO"
                oUserFieldsMD.Description = "Type SBO"
                oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                ' Receives Type.ToString from AddLog, for example "smt_Error", or "-1" from the
                ' overload that has no type.
                oUserFieldsMD.Size = 30
                i = oUserFieldsMD.Add()
                ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
                If i <> 0 Then Return False


            End If
        Next

        ' Parameter table with wildcard "*" defaults for user and host, and "-" or -1 defaults for
        ' the logging settings. It is created in the same stop-at-first-failure way.
        If Not UDTExists("IXVINOR_SBOTLogP") Then
            oUserTablesMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUserTablesMD.TableName = "IXVINOR_SBOTLogP"
            oUserTablesMD.TableDescription = "Paramètres Logs IXVINOR_SBOTools"
            oUserTablesMD.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            i = oUserTablesMD.Add()
            ObsaTix.Objets.ReleaseComObject(oUserTablesMD)
            If i <> 0 Then
                Return False
            End If

            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_SBOTLogP"
            oUserFieldsMD.Name = "Username"
            oUserFieldsMD.Description = "Username"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 30
            oUserFieldsMD.DefaultValue = "*"
            i = oUserFieldsMD.Add()
            ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
            If i <> 0 Then
                Return False
            End If

            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_SBOTLogP"
            oUserFieldsMD.Name = "Hostname"
            oUserFieldsMD.Description = "Hostname"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 30
            oUserFieldsMD.DefaultValue = "*"
            i = oUserFieldsMD.Add()
            ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
            If i <> 0 Then
                Return False
            End If


            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_SBOTLogP"
            oUserFieldsMD.Name = "LogInFile"
            oUserFieldsMD.Description = "LogInFile"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' Y and N are the explicit choices; "-" is the default value and is described as
            ' deferring to the user's preference.
            oUserFieldsMD.ValidValues.Value = "Y"
            oUserFieldsMD.ValidValues.Description = "Yes"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "N"
            oUserFieldsMD.ValidValues.Description = "No"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "-"
            oUserFieldsMD.ValidValues.Description = "UserReg Pref."
            oUserFieldsMD.DefaultValue = "-"
            i = oUserFieldsMD.Add()
            ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
            If i <> 0 Then
                Return False
            End If


            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_SBOTLogP"
            oUserFieldsMD.Name = "LogInDB"
            oUserFieldsMD.Description = "LogInDB"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.ValidValues.Value = "Y"
            oUserFieldsMD.ValidValues.Description = "Yes"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "N"
            oUserFieldsMD.ValidValues.Description = "No"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "-"
            oUserFieldsMD.ValidValues.Description = "UserReg Pref."
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "-"
            i = oUserFieldsMD.Add()
            ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
            If i <> 0 Then
                Return False
            End If

            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_SBOTLogP"
            oUserFieldsMD.Name = "LogLevel"
            oUserFieldsMD.Description = "LogLevel"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            ' A numeric default of -1 marks the level as not set on a new row; LogAutoType below
            ' uses the same convention.
            oUserFieldsMD.DefaultValue = -1
            i = oUserFieldsMD.Add()
            ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
            If i <> 0 Then
                Return False
            End If

            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_SBOTLogP"
            oUserFieldsMD.Name = "LogAutoType"
            oUserFieldsMD.Description = "LogAutoType"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUserFieldsMD.DefaultValue = -1
            i = oUserFieldsMD.Add()
            ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
            If i <> 0 Then
                Return False
            End If

            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "IXVINOR_SBOTLogP"
            oUserFieldsMD.Name = "LogFile"
            oUserFieldsMD.Description = "LogFile"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 250
            oUserFieldsMD.DefaultValue = ""
            i = oUserFieldsMD.Add()
            ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
            If i <> 0 Then
                Return False
            End If
        End If

        ' The metadata references are dropped and a collection is forced so no COM metadata object
        ' is still alive when the recordset below is created.
        oUserTablesMD = Nothing
        oUserFieldsMD = Nothing
        GC.Collect()

        Dim Rec As SAPbobsCOM.Recordset

        Rec = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try
            If IsB1HVersion = False Then
                ' Catalog check so the procedure is created only once per database; an existing
                ' one is left untouched.
                Rec.DoQuery("SELECT 1 FROM sysobjects WHERE name='IXVINOR_ArchiveLog' and xtype='P'")
                If Rec.EoF Then
                    ' In one transaction the procedure copies log rows with U_DateTime up to seven
                    ' days before now into the archive table, then deletes them. Run at 10:00, the
                    ' cutoff is 10:00 seven days earlier. Nothing in this class calls the
                    ' procedure.
                    sql = "create proc IXVINOR_ArchiveLog as" & vbTab & vbTab & _
                        "begin tran" & vbTab & vbTab & _
                        "declare @DatePivot as datetime" & vbTab & vbTab & _
                        "select @DatePivot =DateAdd(d,-7,GetDate())" & vbTab & vbTab & _
                        "insert into [@IXVINOR_SBOTLogArc] select * from [@IXVINOR_SBOTLog] where U_DateTime<=@DatePivot" & vbTab & vbTab & _
                        "delete from [@IXVINOR_SBOTLog] where U_DateTime<=@DatePivot" & vbTab & vbTab & _
                        "commit tran"
                    Rec.DoQuery(sql)
                End If
            Else
                ' The schema name is the company database passed through StrClean, so the check
                ' only finds a procedure in the company's own schema.
                Rec.DoQuery("SELECT 1 FROM ""SYS"".""OBJECTS"" where ""OBJECT_NAME""='IXVINOR_ArchiveLog' and ""OBJECT_TYPE""='PROCEDURE' and ""SCHEMA_NAME""='" & ObsaTix.Objets.StrClean(SBOcomp.CompanyDB, False) & "'")
                If Rec.EoF Then
                    ' Same archive logic, but the cutoff is the current date minus seven days with
                    ' no time part, so a run at 10:00 cuts at midnight seven days earlier.
                    sql = "create procedure ""IXVINOR_ArchiveLog"" " & vbNewLine & _
                    "LANGUAGE SQLSCRIPT " & vbNewLine & _
                    "AS " & vbNewLine & _
                    "DatePivot timestamp; " & vbNewLine & _
                    "begin " & vbNewLine & _
                    "DatePivot:= ADD_DAYS(Current_Date,-7) ; " & vbNewLine & _
                    "insert into ""@IXVINOR_SBOTLOGARC"" select * from ""@IXVINOR_SBOTLOG"" where ""U_DateTime""<=:DatePivot; " & vbNewLine & _
                    "delete from ""@IXVINOR_SBOTLOG"" where ""U_DateTime""<=:DatePivot; " & vbNewLine & _
                    "end"

                    Rec.DoQuery(sql)
                End If
            End If
            ' Rec is released on both the normal and the error path; errors are rethrown to the
            ' caller instead of returning False.
            ObsaTix.Objets.ReleaseComObject(Rec)
        Catch ex As Exception
            ObsaTix.Objets.ReleaseComObject(Rec)
            Throw ex
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Core logger. A level filter comes first, then one text line is built, for example
    ''' "&lt;time&gt; - 1 - smt_Warning - &lt;SBO user&gt; - &lt;Windows user&gt; - &lt;machine&gt;
    ''' - text". That line is written to the file if LogInFile is set. If LogInDB is set, an INSERT
    ''' is queued and run now or later by FlushLog.
    ''' </summary>
    Public Shared Sub AddLog(ByVal pMessage As String, ByVal pLevel As Integer, ByVal Type As SAPbouiCOM.BoStatusBarMessageType)
        Dim msg As String
        Dim sql As String


        ' log if level <=current level
        If pLevel > LogLevel Then Return

        ' Type.ToString gives the member name, or "-1" when the overload without a type passes -1.
        msg = Format(DateTime.Now, "yyyy/MM/dd HH:mm:ss") & " - " & pLevel.ToString & " - " & Type.ToString & " - "
        ' Only this file line handles a missing company ("N/A"); the database branch below reads
        ' SBOcomp.UserName directly, so it requires a connected company.
        If Not SBOcomp Is Nothing Then
            msg &= SBOcomp.UserName
        Else
            msg &= "N/A"
        End If
        msg &= " - " & Environment.UserName & " - " & Environment.MachineName & " - " & pMessage

        ' The file line is written immediately, even inside a transaction, so the file can hold
        ' lines whose database rows are still queued.
        If LogInFile Then FileWrite(LogFile, msg & vbNewLine, True, False)



        If LogInDB Then

            sql = ""
            ' For the T-SQL dialect the statement numbers itself under UPDLOCK and HOLDLOCK. If
            ' the highest Code is 41, @NextCode becomes "42", and STUFF into "00000000" at
            ' position 9-2=7 gives "00000042".
            If Not IsB1HVersion Then
                sql = "begin tran" & vbNewLine & _
                    "declare @NextCode as varchar(8) ;" & vbNewLine & _
                    "select @NextCode=cast(coalesce(Max(cast(Code as int)),0)+1 as varchar(8)) FROM [@IXVINOR_SBOTLog] WITH (UPDLOCK, HOLDLOCK) ; " & vbNewLine & _
                    "select @NextCode=stuff('00000000',9-len(@NextCode),len(@NextCode),@NextCode) ; " & vbNewLine
            End If

            ' @NextCode fills both Code and Name. In the other dialect no variable is declared,
            ' and FlushLog replaces the literal text @NextCode with a quoted number. Every string
            ' value goes through StrClean before it is concatenated.
            sql &= "insert into ""@IXVINOR_SBOTLOG"" (""Code"",""Name"", ""U_DateTime"", ""U_Login"",""U_UserName"",""U_HostName"",""U_Details"", ""U_Level"", ""U_TypeSBO"") " & _
                "VALUES (@NextCode, @NextCode, '" & ObsaTix.Objets.StrClean(Format(DateTime.Now, "yyyy-MM-dd HH:mm:ss"), False) & "', '" & ObsaTix.Objets.StrClean(SBOcomp.UserName, False) & _
                "','" & ObsaTix.Objets.StrClean(Environment.UserName, False) & _
                "','" & ObsaTix.Objets.StrClean(Environment.MachineName, False) & _
                "','" & ObsaTix.Objets.StrClean(pMessage, False) & _
                "'," & pLevel.ToString & _
                ",'" & ObsaTix.Objets.StrClean(Type.ToString, False) & "')"
            If Not IsB1HVersion Then
                sql &= "; " & vbNewLine & "commit" & vbNewLine
            End If


            ' Queued rather than executed, so the row is written by FlushLog, whose timing depends
            ' on the DI transaction state checked next.
            logs.Add(sql)

            'Si pas de transaction en cours (retour normal), on flush
            If SBOcomp.InTransaction = False Then
                ' Log lines raised during a DI transaction wait for EndTransaction, which flushes
                ' them after the transaction is committed or rolled back, so a rollback does not
                ' remove them.
                FlushLog()
            End If

        End If


    End Sub

    Public Shared Sub AddLog(ByVal pMessage As String, Optional ByVal pLevel As Integer = 0)
        ' -1 is passed as the message type, so rows from this overload get "-1" in U_TypeSBO.
        AddLog(pMessage, pLevel, -1)
    End Sub

    Public Shared Sub AddLog(ByVal pMessage As String, ByVal Type As SAPbouiCOM.BoStatusBarMessageType)
        ' Level 0, so the message passes the filter whenever LogLevel is 0 or higher.
        AddLog(pMessage, 0, Type)
    End Sub

    Public Shared Sub LogSystemInfos(Optional ByVal pLevel As Integer = 3)
        AddLog(GetSystemInfos, pLevel)
    End Sub

    ''' <summary>
    ''' Runs every queued INSERT on one recordset. For the B1H dialect it first locks the log table,
    ''' reads the highest Code and numbers each statement in turn: a maximum of "00000041" gives
    ''' "00000042", then "00000043", and so on, until the final COMMIT. The T-SQL statements number
    ''' themselves, so newid is ignored there.
    ''' </summary>
    Public Shared Sub FlushLog()
        Dim sql As String
        Dim newid As String = "00000000"
        Dim Rec As SAPbobsCOM.Recordset

        Rec = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try
            If IsB1HVersion Then
                Rec.DoQuery("LOCK TABLE ""@IXVINOR_SBOTLOG"" IN EXCLUSIVE MODE")
                ' MAX over the text Code works as a number only because every Code is zero-padded
                ' to eight digits.
                Rec.DoQuery("SELECT MAX(""Code"") FROM ""@IXVINOR_SBOTLOG""")
                newid = Format(Objets.xVal(ObsaTix.Objets.GetStr(Rec.Fields.Item(0).Value, False)) + 1, "00000000")
            End If

            For Each sql In logs
                Try
                    If IsB1HVersion Then
                        ' Only the local copy of the text is changed; the queued entry keeps
                        ' @NextCode.
                        sql = sql.Replace("@NextCode", "'" & newid & "'")
                    End If
                    Rec.DoQuery(sql)
                Catch ex As Exception
                    ' A failed statement is retried once. If the retry also fails, a warning
                    ' carrying the first error's message goes to the file when LogInFile is set,
                    ' and the loop moves on.
                    Try
                        Rec.DoQuery(sql)
                    Catch ex2 As Exception
                        If LogInFile Then
                            FileWrite(LogFile, "Attention : impossible d'enregistrer le log dans la base de données : " & ex.Message & vbNewLine, True, False)
                        End If
                    End Try

                End Try
                ' The counter advances even when both attempts failed, so that number is not used
                ' by any row from this flush.
                newid = Format(xVal(GetStr(newid)) + 1, "00000000")
            Next
            If IsB1HVersion Then
                ' Ends the transaction that holds the exclusive lock taken before the loop.
                Rec.DoQuery("COMMIT")
            End If
            ObsaTix.Objets.ReleaseComObject(Rec)

        Catch ex As Exception
            ObsaTix.Objets.ReleaseComObject(Rec)
            ' Errors outside the per-statement handlers, such as the lock, MAX or COMMIT, skip the
            ' Clear below, so the whole queue stays and is run again on the next flush.
            Throw
        End Try

        logs.Clear()

    End Sub

    ''' <summary>
    ''' Order matters. The start is logged while no DI transaction is open, so that line is flushed
    ''' at once. The two collections are snapshotted before any change, the flag is set, and the DI
    ''' transaction starts with alerts turned off until EndTransaction.
    ''' </summary>
    Public Shared Sub StartTransaction()

        If InTransaction = False Then
            AddLog("Début de transaction", 5)

            ' CopyCol takes the live collection first and the SAV field second here;
            ' EndTransaction calls it the other way round on rollback.
            CopyCol(colBackupLinkCustomerEquipmentCard, SAVcolBackupLinkCustomerEquipmentCard)
            CopyCol(colBackupLinkServiceContract, SAVcolBackupLinkServiceContract)


            InTransaction = True

            SBOcomp.StartTransaction()
            If Not SBOapp Is Nothing Then
                SBOapp.Company.enableAlerts = False
            End If
        Else
            'Tentative de début de transaction dans une transaction
            AddLog("Tentative de début de transaction échouée : transaction déjà ouverte", 1)
            ' A nested call changes no state: it logs at level 1 and throws.
            Throw New Exception("Transaction déja ouverte. Impossible d'en ouvrir une autre")
        End If
    End Sub

    ''' <summary>
    ''' Closes the transaction opened by StartTransaction. The DI company may already report no open
    ''' transaction, for example after DI rolled it back itself, and then only the rollback is
    ''' logged. On rollback the collection snapshots are restored and an optional message box is
    ''' shown. The flag is then cleared and the queued log is flushed outside any transaction.
    ''' </summary>
    Public Shared Sub EndTransaction(ByVal pType As SAPbobsCOM.BoWfTransOpt, Optional ByVal pLogIfRollback As Boolean = True, Optional ByVal pLogLevel As Integer = 3, Optional ByVal pMessageBoxIfRollback As Boolean = False, Optional ByVal pMessageBox_Text As String = "Opération annulée")
        Try
            If InTransaction = True Then
                If SBOcomp.InTransaction = True Then
                    ' Called with pType as given; a commit logs nothing here.
                    SBOcomp.EndTransaction(pType)
                    If pType = SAPbobsCOM.BoWfTransOpt.wf_RollBack Then
                        If pLogIfRollback Then AddLog("Rollback DI effectué", pLogLevel)
                    End If
                Else
                    If pType = SAPbobsCOM.BoWfTransOpt.wf_RollBack Then
                        If pLogIfRollback Then AddLog("Rollback DI déja effectué", pLogLevel)
                    End If
                End If

                If pType = SAPbobsCOM.BoWfTransOpt.wf_RollBack Then
                    CopyCol(SAVcolBackupLinkCustomerEquipmentCard, colBackupLinkCustomerEquipmentCard)
                    CopyCol(SAVcolBackupLinkServiceContract, colBackupLinkServiceContract)

                    If pMessageBoxIfRollback = True Then
                        SBOapp.MessageBox(pMessageBox_Text, 1, "Ok")
                    End If
                End If
                ' Cleared before FlushLog, so a flush error still leaves the add-on free to start
                ' a new transaction.
                InTransaction = False
                FlushLog()

            Else
                'Tentative de commit d'une transaction non démarrée 
                Throw New Exception("Aucune transaction ouverte. Impossible de fermer la transaction")
            End If

            ' Alerts are turned back on both on success and in the Catch, undoing what
            ' StartTransaction turned off.
            If Not SBOapp Is Nothing Then
                SBOapp.Company.enableAlerts = True
            End If

        Catch ex As Exception
            If Not SBOapp Is Nothing Then
                SBOapp.Company.enableAlerts = True
            End If
            Throw
        End Try


    End Sub


    ''' <summary>
    ''' Shows a status bar message and, depending on LogAutoType, also logs it. LogAll logs every
    ''' type, LogError only errors, and LogWarningAndError errors and warnings. Errors map to level
    ''' 0, warnings to 1 and anything else to 3, and AddLog then applies LogLevel. With
    ''' LogWarningAndError and LogLevel 0, a warning passes here at level 1 but AddLog drops it.
    ''' Logging happens even when SBOapp is Nothing.
    ''' </summary>
    Public Shared Sub StatusBarSetText(ByVal pMessage As String, Optional ByVal Seconds As SAPbouiCOM.BoMessageTime = SAPbouiCOM.BoMessageTime.bmt_Long, Optional ByVal Type As SAPbouiCOM.BoStatusBarMessageType = SAPbouiCOM.BoStatusBarMessageType.smt_Success)
        Dim pLevel As Integer

        If LogAutoType <> EnumLogType.LogNone Then
            If LogAutoType = EnumLogType.LogAll OrElse _
            (LogAutoType = EnumLogType.LogError And Type = SAPbouiCOM.BoStatusBarMessageType.smt_Error) OrElse _
            (LogAutoType = EnumLogType.LogWarningAndError And ((Type = SAPbouiCOM.BoStatusBarMessageType.smt_Error) Or (Type = SAPbouiCOM.BoStatusBarMessageType.smt_Warning))) Then
                Select Case Type
                    Case SAPbouiCOM.BoStatusBarMessageType.smt_Error
                        pLevel = 0
                    Case SAPbouiCOM.BoStatusBarMessageType.smt_Warning
                        pLevel = 1
                    Case Else
                        pLevel = 3
                End Select
                AddLog(pMessage, pLevel, Type)
            End If
        End If

        If Not SBOapp Is Nothing Then SBOapp.StatusBar.SetText(pMessage, Seconds, Type)

    End Sub

    ''' <summary>
    ''' When IsError is omitted it defaults to True, so the message is shown and logged as an error.
    ''' </summary>
    Public Shared Sub SetStatusBarMessage(ByVal pMessage As String, Optional ByVal Seconds As SAPbouiCOM.BoMessageTime = SAPbouiCOM.BoMessageTime.bmt_Long, Optional ByVal IsError As Boolean = True)

        If IsError Then
            StatusBarSetText(pMessage, Seconds, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        Else
            StatusBarSetText(pMessage, Seconds, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
        End If


    End Sub

    ''' <summary>
    ''' Shows the text as a medium-length warning on the status bar when the UI is connected, then
    ''' builds a MessageBox from the text and the title.
    ''' </summary>
    Public Shared Sub SetMessageBox(ByVal pMessage As String, ByVal pTitre As String)
        Dim ln As MessageBox

        If Not SBOapp Is Nothing Then SBOapp.StatusBar.SetText(pMessage, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
        ln = New MessageBox(pMessage, pTitre)

    End Sub


    ''' <summary>
    ''' Two ways to connect. By default it attaches to the UI API and takes the DI company the UI
    ''' already holds. In compatibility mode it creates its own DI company object and logs it in
    ''' with the UI's connection context. It returns True or False and fills the LastError fields on
    ''' failure instead of throwing.
    ''' </summary>
    Public Shared Function Connect(Optional ByVal pConnectionString As String = "0030002C0030002C00530041005000420044005F00440061007400650076002C0050004C006F006D0056004900490056", Optional ByVal pForceSBO2005CompatibilityMode As Boolean = False) As Boolean
        Try

            If pForceSBO2005CompatibilityMode Then
                Dim sbogui As New SAPbouiCOM.SboGuiApiClass
                sbogui.connect(pConnectionString)
                SBOapp = sbogui.GetApplication(-1)


                Dim SBOcomp_Local As SAPbobsCOM.Company
                Dim sSCCAddonGUID As New Guid("{632F4591-AA62-4219-8FB6-22BCF5F60090}")
                ' The company object is created from this class id through Activator rather than
                ' with New.
                SBOcomp_Local = Activator.CreateInstance(System.Type.GetTypeFromCLSID(sSCCAddonGUID))
                'Context de connexion utilisé par BO s'il est lancé par nos soins
                Dim sCookie As String
                Dim sConnectionContext As String
                Dim lRetCode As Integer
                sCookie = SBOcomp_Local.GetContextCookie
                ' The cookie from the new company object is exchanged with the UI for a login
                ' context, so the DI connection reuses the UI session.
                sConnectionContext = SBOapp.Company.GetConnectionContext(sCookie)

                If Not SBOcomp Is Nothing Then
                    If SBOcomp.Connected Then
                        ' The previous company is disconnected before the new login. SBOcomp is
                        ' replaced only after a successful Connect, so on any failure below it
                        ' still refers to the old, now disconnected, object.
                        SBOcomp.disconnect()
                    End If
                End If

                lRetCode = SBOcomp_Local.SetSboLoginContext(sConnectionContext)
                If lRetCode <> 0 Then
                    LastErrorNum = lRetCode
                    LastErrorString = "Echec de l'application du contexte de connexion (code " & lRetCode & ")"
                    ' Assigning the function name sets the result that Exit Function returns;
                    ' SBOforms has not been refreshed yet on this path.
                    Connect = False
                    Exit Function
                End If
                SBOforms = SBOapp.Forms

                lRetCode = SBOcomp_Local.Connect()
                If lRetCode = 0 Then
                    SBOcomp = SBOcomp_Local
                    Connect = True
                Else
                    SBOcomp_Local.GetLastError(LastErrorNum, LastErrorString)
                    ' For the "Resource error" message only, a French hint about clearing a
                    ' temporary directory is appended.
                    If LastErrorString = "Resource error" Then LastErrorString = LastErrorString & " (essayez de supprimer le répertoire %TEMP%\SM_OBS_DLL et relancez SAP Business One)"
                    Connect = False

                    Exit Function
                End If

            Else

                Dim sbogui As New SAPbouiCOM.SboGuiApiClass
                sbogui.connect(pConnectionString)
                SBOapp = sbogui.GetApplication(-1)
                SBOforms = SBOapp.Forms
                ' In this mode the DI company is the one owned by the UI session, so no separate
                ' login or error code is checked.
                SBOcomp = SBOapp.Company.GetDICompany


                Connect = True
            End If
        Catch ex As Exception
            ' Inside the Catch, Err mirrors the caught exception, so its number, description and
            ' source fill the LastError fields.
            LastErrorNum = Err.Number
            LastErrorString = Err.Description
            If LastErrorString = "Resource error" Then LastErrorString = LastErrorString & " (essayez de supprimer le répertoire %TEMP%\SM_OBS_DLL et relancez SAP Business One)"

            LastErrorSource = Err.Source
            Connect = False
        End Try
    End Function

    ''' <summary>
    ''' Attaches to the UI only and sets SBOcomp to Nothing. AddLog then writes "N/A" as the SBO
    ''' user, but database logging, FlushLog, InitLogTable and the transaction methods need Connect
    ''' instead.
    ''' </summary>
    Public Shared Function ConnectOnlyUI(Optional ByVal pConnectionString As String = "0030002C0030002C00530041005000420044005F00440061007400650076002C0050004C006F006D0056004900490056") As Boolean
        Try
            Dim sbogui As New SAPbouiCOM.SboGuiApiClass
            sbogui.connect(pConnectionString)
            SBOapp = sbogui.GetApplication(-1)
            SBOforms = SBOapp.Forms

            ' Cleared even if an earlier Connect had set it, so a company from a previous
            ' connection is not kept.
            SBOcomp = Nothing

            ConnectOnlyUI = True
        Catch ex As Exception
            LastErrorNum = Err.Number
            LastErrorString = Err.Description
            LastErrorSource = Err.Source
            ConnectOnlyUI = False
        End Try
    End Function


End Class
