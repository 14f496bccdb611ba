' Renders an address held in the clsAddressFormater fields as text by following a format string of
' literal characters and $-prefixed field codes, and adds shared UI helpers for the SAP Business
' One client. The parameterless ToString resolves the country and state against the OCRY and OCST
' tables and reads the country's format from OADF. It then hands that format to the parser:
' ToString(format) loops ReadToNextField and ReadField, which share the cursor iC, the length nC,
' the accumulated ResultString and the pending LengthNextField. The UI part focuses the client
' window, opens a document form, manages event filters and routes form data events to registered
' form wrappers.
Imports System.Xml
Imports System.IO
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports ObsaTix

Partial Public Class SBOTools

    Partial Public Class clsAddressFormater

        ''' <summary>
        ''' Maps one field code to its value; the style text picks between code and full name for
        ''' codes 5 and 6 and is then passed to DoStyle. For example, with LengthNextField at 3 and
        ''' Ville "Paris", code "2" yields "Par" before styling.
        ''' </summary>
        Private Function GetFieldValueByCode(pFieldCode As String, Optional pStyle As String = "") As String
            Dim vValue As String = ""
            Select Case pFieldCode
                Case "1" : vValue = Rue
                Case "2" : vValue = Ville
                Case "3" : vValue = CP
                Case "4" : vValue = District
                Case "5"
                    ' A style containing "D", or an empty state code, gives the full state name;
                    ' otherwise the short code is used.
                    If pStyle.Contains("D") OrElse CodeEtatFederal = "" Then
                        vValue = EtatFederal
                    Else
                        vValue = CodeEtatFederal
                    End If
                Case "6"
                    If pStyle.Contains("D") OrElse CodePays = "" Then
                        vValue = Pays
                    Else
                        vValue = CodePays
                    End If
                Case "7" : vValue = Batiments
                Case "B" : vValue = BatimentsEtagePorte
                Case "A" : vValue = TypeAdresse
                Case "T" : vValue = NRue
                Case "N" : vValue = vbCrLf
                Case "8" : vValue = IdAdresse2
                Case "9" : vValue = IdAdresse3
                Case "{FN}" : vValue = Prenom
                Case "{MN}" : vValue = DeuxiemePrenom
                Case "{LN}" : vValue = Nom
                Case "{TITLE}" : vValue = Titre
                Case "{POSITION}" : vValue = Poste
                Case "{GLN}" : vValue = CodeLieuFonction
                ' "L" prints nothing; it sets the length used to truncate the next field, taken
                ' from the style text passed through Objets.xVal.
                Case "L"
                    LengthNextField = CInt(Objets.xVal(pStyle))
                    Return ""
                ' Unknown codes are echoed as literal text, so "$X" outputs "X" after styling.
                Case Else
                    vValue = pFieldCode
            End Select
            ' The truncation applies only once and includes the CRLF from code "N"; it is then
            ' reset to -1.
            If LengthNextField > -1 Then
                vValue = Left(vValue, LengthNextField)
                LengthNextField = -1
            End If
            Return DoStyle(vValue, pStyle)
        End Function

        ''' <summary>
        ''' Copies literal text until the next "$" or the end, leaving iC on the "$".
        ''' </summary>
        Private Sub ReadToNextField()
            While iC < StringFormat.Length AndAlso StringFormat(iC) <> "$"
                ResultString &= StringFormat(iC)
                iC += 1
            End While
        End Sub

        ''' <summary>
        ''' Parses one field token: "$", then a one-character code or a {NAME} code, then an
        ''' optional [style]. An unclosed brace or bracket runs to the end of the format.
        ''' </summary>
        Private Sub ReadField()
            Dim vCode As String = ""
            iC += 1
            If iC < nC Then
                vCode = StringFormat(iC)
            End If
            iC += 1
            ' Braced codes are rebuilt with their closing brace, giving keys such as "{FN}" that
            ' GetFieldValueByCode matches.
            If vCode = "{" Then
                While iC < nC AndAlso StringFormat(iC) <> "}"
                    vCode &= StringFormat(iC)
                    iC += 1
                End While
                vCode &= "}"
                iC += 1
            End If
            Dim vStyle As String = ""
            If iC < nC AndAlso StringFormat(iC) = "[" Then
                iC += 1
                While iC < nC AndAlso StringFormat(iC) <> "]"
                    vStyle &= StringFormat(iC)
                    iC += 1
                End While
                iC += 1
            End If
            ResultString &= GetFieldValueByCode(vCode, vStyle)
        End Sub

        ''' <summary>
        ''' Resets all parser state before each run, so one instance can format several strings one
        ''' after another.
        ''' </summary>
        Public Overloads Function ToString(pStringFormat As String) As String
            StringFormat = pStringFormat
            ResultString = ""
            iC = 0
            nC = StringFormat.Length
            LengthNextField = -1
            ' If the last literal run reaches the end, ReadField still runs once with an empty
            ' code.
            While iC < nC
                ReadToNextField()
                ReadField()
            End While
            Return ResultString
        End Function

        ''' <summary>
        ''' Finds the country, reads its address format, normalizes the country and state fields,
        ''' then renders the address with that format.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim vFormat As String
            Dim oRcSet As SAPbobsCOM.Recordset = DirectCast(SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            ' Tries four lookups in turn: code by code, name by name, then the two values swapped,
            ' so a name stored in the code field still matches.
            oRcSet.DoQuery("SELECT ""Code"", ""Name"", ""AddrFormat"" FROM OCRY WHERE ""Code""='" & Objets.StrClean(CodePays, False) & "'")
            If oRcSet.EoF Then
                oRcSet.DoQuery("SELECT ""Code"", ""Name"", ""AddrFormat"" FROM OCRY WHERE ""Name""='" & Objets.StrClean(Pays, False) & "'")
            End If
            If oRcSet.EoF Then
                oRcSet.DoQuery("SELECT ""Code"", ""Name"", ""AddrFormat"" FROM OCRY WHERE ""Code""='" & Objets.StrClean(Pays, False) & "'")
            End If
            If oRcSet.EoF Then
                oRcSet.DoQuery("SELECT ""Code"", ""Name"", ""AddrFormat"" FROM OCRY WHERE ""Name""='" & Objets.StrClean(CodePays, False) & "'")
            End If
            ' Only the country is required; the recordset is released before the exception is
            ' thrown.
            If oRcSet.EoF Then
                ObsaTix.Objets.ReleaseComObject(oRcSet)
                Throw New Exception("Country not found.")
            End If
            ' The format is read before the recordset is reused for the state queries, which
            ' replace its rows.
            vFormat = SBOTools.GetSelect("SELECT ""Format"" FROM OADF WHERE ""Code""=" & oRcSet.Fields.Item("AddrFormat").Value.ToString())
            ' These assignments overwrite the caller's country fields with the stored code and
            ' name.
            CodePays = CStr(oRcSet.Fields.Item("Code").Value)
            Pays = CStr(oRcSet.Fields.Item("Name").Value)
            ' The state lookup uses the same four-step order, but a miss is tolerated and leaves
            ' both state fields as given.
            oRcSet.DoQuery("SELECT ""Code"", ""Name"" FROM OCST WHERE ""Code""='" & Objets.StrClean(CodeEtatFederal, False) & "'")
            If oRcSet.EoF Then
                oRcSet.DoQuery("SELECT ""Code"", ""Name"" FROM OCST WHERE ""Name""='" & Objets.StrClean(EtatFederal, False) & "'")
            End If
            If oRcSet.EoF Then
                oRcSet.DoQuery("SELECT ""Code"", ""Name"" FROM OCST WHERE ""Code""='" & Objets.StrClean(EtatFederal, False) & "'")
            End If
            If oRcSet.EoF Then
                oRcSet.DoQuery("SELECT ""Code"", ""Name"" FROM OCST WHERE ""Name""='" & Objets.StrClean(CodeEtatFederal, False) & "'")
            End If
            If Not oRcSet.EoF Then
                CodeEtatFederal = CStr(oRcSet.Fields.Item("Code").Value)
                EtatFederal = CStr(oRcSet.Fields.Item("Name").Value)
            End If
            ObsaTix.Objets.ReleaseComObject(oRcSet)
            oRcSet = Nothing
            Return Me.ToString(vFormat)
        End Function
    End Class


#Region "UI"

#Region "Members"

    Partial Public Class UI
        ''' <summary>
        ''' Shared WithEvents field whose value comes from SBOTools.SBOapp when the class
        ''' initializes; the Handles clause below binds the data event to it.
        ''' </summary>
        Public Shared WithEvents SBOApp As SAPbouiCOM.Application = SBOTools.SBOapp
#End Region


#Region "FUNCTIONS & SUB"
        ''' <summary>
        ''' Marks this session's window by giving it a unique title, finds the matching client
        ''' process, then restores the title on both paths.
        ''' </summary>
        Public Shared Sub SetFocusToB1()
            Dim vTitle As String = SBOApp.Desktop.Title
            ' The user name and current time make the title distinct from other open client
            ' windows.
            SBOApp.Desktop.Title = "SBO under " & SBOApp.Company.UserName & " - " & Now.ToString
            Dim vProcess() As Process = Process.GetProcessesByName("SAP Business One")
            For ip = 0 To vProcess.Length - 1
                If vProcess(ip).MainWindowTitle = SBOApp.Desktop.Title Then
                    SBOApp.Desktop.Title = vTitle
                    AppActivate(vProcess(ip).Id)
                    Exit Sub
                End If
            Next
            SBOApp.Desktop.Title = vTitle
        End Sub

        ''' <summary>
        ''' Returns the UniqueID of the opened form, or an empty string when the active form after
        ''' the menu call is not type 149.
        ''' </summary>
        Public Shared Function OpenDevis(ByVal pDocEntry As Integer) As String
            OpenDevis = ""
            ' Ouverture d'un devis
            Dim oRcSet As SAPbobsCOM.Recordset = DirectCast(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            SBOApp.ActivateMenuItem("2049")
            ' In find mode, the DocNum for the given DocEntry goes into item 8 and item 1 is
            ' clicked; if no row exists, the form stays empty in find mode.
            If SboActiveForm.TypeEx = "149" Then
                Dim oForm = SboActiveForm
                OpenDevis = oForm.UniqueID : oForm.Mode = BoFormMode.fm_FIND_MODE
                oRcSet.DoQuery("SELECT ""DocNum"" FROM OQUT WHERE ""DocEntry""=" & pDocEntry.ToString())
                If Not oRcSet.EoF Then
                    DirectCast(oForm.Items.Item("8").Specific, SAPbouiCOM.EditText).Value = oRcSet.Fields.Item(0).Value.ToString
                    oForm.Items.Item("1").Click()
                End If
            End If
            ObsaTix.Objets.ReleaseComObject(oRcSet)
        End Function

        ''' <summary>
        ''' Reads a filter file in which each line starting with "Events" begins a new filter and
        ''' the following lines add form types to it.
        ''' </summary>
        Public Shared Sub LoadFilters(pFileName As String, Optional ByRef pSboApp As SAPbouiCOM.Application = Nothing)
            Dim StrLine As String, Evt As String
            Dim temAddIn As SAPbouiCOM.EventFilter = Nothing
            Dim vEventFilters As New SAPbouiCOM.EventFilters
            Dim SRecT As New StreamReader(pFileName)
            Dim vSboApp As SAPbouiCOM.Application
            vSboApp = If(pSboApp IsNot Nothing, pSboApp, SBOApp)
            Try
                While (SRecT.EndOfStream <> True)
                    StrLine = SRecT.ReadLine
                    ' The event type is read from the text beginning at the line's second space
                    ' and converted to BoEventTypes.
                    If StrLine.StartsWith("Events") Then
                        Evt = StrLine.Substring(StrLine.IndexOf(" ") + 1)
                        temAddIn = vEventFilters.Add(CType(Evt.Substring(Evt.IndexOf(" ")), SAPbouiCOM.BoEventTypes))
                    ElseIf temAddIn IsNot Nothing Then
                        temAddIn.AddEx(StrLine.Substring(StrLine.IndexOf(">") + 1))
                    End If
                End While
                ' The whole set is applied in one call; the reader is closed in Finally even if
                ' parsing fails.
                vSboApp.SetFilter(vEventFilters)
            Finally
                SRecT.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Makes sure the event type, and optionally a form type, are present in the application's
        ''' current filters.
        ''' </summary>
        Public Shared Sub CheckEventFilter(pEventType As BoEventTypes, Optional pFormType As String = Nothing)
            If UI.SBOApp Is Nothing Then Exit Sub
            Dim vFilters As EventFilters = SBOApp.GetFilter
            ' A lone ALL_EVENTS filter whose only entry is ALL_FORMS counts as no filtering, so a
            ' fresh set is started.
            If vFilters Is Nothing OrElse vFilters.Count = 0 OrElse (vFilters.Count = 1 AndAlso vFilters.Item(0).EventType = BoEventTypes.et_ALL_EVENTS AndAlso vFilters.Item(0).Count = 1 AndAlso vFilters.Item(0).Item(0).StringValue = "ALL_FORMS") Then
                ' Bugfix code : if there is no filter, decleare a new event filters variable.
                vFilters = New EventFilters
            End If
            Dim vEventFilter As EventFilter = GetEventFilter(vFilters, pEventType)
            ' If the form type is already listed, the method returns without calling SetFilter
            ' again.
            If pFormType IsNot Nothing Then
                For i As Integer = 0 To vEventFilter.Count - 1
                    If vEventFilter.Item(i).StringValue = pFormType Then Exit Sub
                Next
                vEventFilter.AddEx(pFormType)
            End If
            SBOApp.SetFilter(vFilters)
        End Sub
#End Region

        ' 2 2010 Exception Catched
        Private Shared Sub SBOapp_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles SBOApp.FormDataEvent
            ' Dispatches form data events to the clsSBOForms wrapper registered under the form's
            ' UID; BubbleEvent is passed by reference so the wrapper can cancel the event.
            Dim StrValeur As String
            Try
                StrValeur = BusinessObjectInfo.FormUID
                Try
                    Dim htf As Hashtable = SBOTools.UI.Forms.htForms
                    ' Forms without a registered wrapper are ignored.
                    If htf.ContainsKey(StrValeur) Then
                        With DirectCast(htf(StrValeur), clsSBOForms)
                            .FormDataEvent(BusinessObjectInfo, BubbleEvent)
                        End With
                    End If
                    htf = Nothing
                    Exit Sub
                Catch ex As Exception
                    ' Handler errors go to the status bar with form type, UID and event type;
                    ' failures outside this block fall to the outer message box.
                    SBOTools.SetStatusBarMessage(My.Application.Info.ProductName & " : SBOapp_FormDataEvent : " & ex.Message & " (Détails: FormType=" & BusinessObjectInfo.FormTypeEx.ToString & "," & "FormUID=" & StrValeur.ToString & "," & "Evt=" & BusinessObjectInfo.EventType.ToString & " " & ex.StackTrace & ")", CType(20, SAPbouiCOM.BoMessageTime), True)
                End Try
                Exit Sub
            Catch ex As Exception
                MsgBox(ex.Message & vbNewLine & ex.StackTrace, vbCritical, "Exception SBOTOOLS")
            End Try
        End Sub

    End Class
#End Region

End Class
