' Reads and writes the values of items on open SAP Business One forms through the shared SBOforms
' collection. It also converts numbers to and from strings using the company's separators, and
' wraps DI API lookups for document series, weight units, price lists and item prices. The form
' getters and setters find the item by form UID and item UID, cast its Specific object to the
' expected UI type, and by default show any exception on the status bar instead of raising it. A
' failure therefore looks like an empty string, False or an unchanged value. The data-source
' helpers also record the error in LastErrorNum, LastErrorString and LastErrorSource. Most
' database lookups create a Recordset or bridge object from SBOcomp and release it through
' ObsaTix.Objets.ReleaseComObject once the value is read.
Imports System.Collections.Generic
Imports System.Linq
Imports ObsaTix
Imports SAPbobsCOM

Partial Public Class SBOTools

#Region "Class helper - GetVal / SetVal current form"

#Region "GetVal"
    ''' <summary>
    ''' Dispatches on the item's UI type to the matching typed getter. Types not listed, such as a
    ''' matrix or grid, return an empty string. A check box's Boolean is converted implicitly to
    ''' "True" or "False". The typed getters catch their own errors, so this handler mainly sees a
    ''' form or item UID that cannot be found. Callers cannot tell an empty value from a failure.
    ''' </summary>
    Public Shared Function GetValItem(ByVal pFormUID As String, ByVal pItemUID As String) As String
        Dim oItem As SAPbouiCOM.Item = Nothing

        Try
            oItem = SBOforms.Item(pFormUID).Items.Item(pItemUID)

            Select Case oItem.Type
                Case SAPbouiCOM.BoFormItemTypes.it_STATIC
                    Return GetValStaticText(pFormUID, pItemUID)
                Case SAPbouiCOM.BoFormItemTypes.it_EDIT
                    Return GetValEditText(pFormUID, pItemUID)
                Case SAPbouiCOM.BoFormItemTypes.it_BUTTON
                    Return GetValButton(pFormUID, pItemUID)
                Case SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX
                    Return GetValCheckBox(pFormUID, pItemUID)
                Case SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX
                    Return GetValComboBox(pFormUID, pItemUID)
                Case SAPbouiCOM.BoFormItemTypes.it_OPTION_BUTTON
                    Return GetValOption(pFormUID, pItemUID)
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            Return ""
        End Try
    End Function

    Public Shared Function GetValEditText(ByVal pFormUID As String, ByVal pItemUID As String) As String
        Dim oTxt As SAPbouiCOM.EditText

        Try
            ' Specific is late-bound, so an item that is not an edit text fails on the assignment
            ' and ends in the Catch with an empty result.
            oTxt = SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific
            Return oTxt.Value.ToString
        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            Return ""
        End Try

    End Function
    Public Shared Function GetValStaticText(ByVal pFormUID As String, ByVal pItemUID As String) As String
        Dim oTxt As SAPbouiCOM.StaticText

        Try
            oTxt = SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific
            ' Static texts carry their text in Caption rather than Value, and so do buttons below.
            Return oTxt.Caption.ToString
        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            Return ""
        End Try

    End Function
    Public Shared Function GetValButton(ByVal pFormUID As String, ByVal pItemUID As String) As String
        Dim oTxt As SAPbouiCOM.Button

        Try
            oTxt = SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific
            Return oTxt.Caption.ToString
        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            Return ""
        End Try

    End Function
    Public Shared Function GetValComboBox(ByVal pFormUID As String, ByVal pItemUID As String) As String
        Dim obox As SAPbouiCOM.ComboBox

        Try
            obox = SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific
            ' Selected is Nothing while no valid value is chosen, so an unselected combo returns
            ' an empty string rather than throwing.
            If obox.Selected Is Nothing Then
                Return ""
            Else
                Return obox.Selected.Value
            End If
        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Returns False both when the box is unchecked and when the lookup fails.
    ''' </summary>
    Public Shared Function GetValCheckBox(ByVal pFormUID As String, ByVal pItemUID As String) As Boolean
        Dim oCheck As SAPbouiCOM.CheckBox

        Try
            oCheck = SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific
            Return oCheck.Checked
        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            Return False
        End Try

    End Function
    Public Shared Function GetValOption(ByVal pFormUID As String, ByVal pItemUID As String) As String
        Dim oOption As SAPbouiCOM.OptionBtn

        Try
            oOption = SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific
            ' Reads the user data source the button is bound to, not the button itself. Every
            ' option button bound to the same alias therefore returns the same value, which is the
            ' ValOn of whichever button in the group is selected.
            Return SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(oOption.DataBind.Alias).Value.ToString()
        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Passing pShowError as False suppresses only the status bar message; the LastError fields are
    ''' still set.
    ''' </summary>
    Public Shared Function GetValDataSource(ByVal pFormUID As String, ByVal pBindAlias As String, Optional ByVal pShowError As Boolean = True) As String
        Try
            Return SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(pBindAlias).Value.ToString
        Catch ex As Exception
            LastErrorNum = -1
            LastErrorString = ex.Message
            LastErrorSource = "SBOTools.GetValDataSource(" & pFormUID & "," & pBindAlias & ")"
            If pShowError = True Then
                StatusBarSetText(LastErrorSource & " : " & LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            End If
            Return ""
        End Try
    End Function
#End Region

#Region "SetVal"

#Region "SetValEditText"
    Public Shared Sub SetValEditText(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pStr As String, Optional ByVal UseAsyncMethod As Boolean = False)
        Dim oTxt As SAPbouiCOM.EditText

        Dim oAsync As clsAsynchronous
        Dim oThread As System.Threading.Thread

        Try
            ' In async mode the value is handed to a clsAsynchronous instance and its SetVal runs
            ' on a new thread. This method returns as soon as the thread starts, and exceptions
            ' raised on that thread are not caught by this Try.
            If UseAsyncMethod Then
                oAsync = New clsAsynchronous
                With oAsync
                    .FormUID = pFormUID
                    .ItemUID = pItemUID
                    .Val = pStr
                    oThread = New System.Threading.Thread(AddressOf .SetVal)
                    oThread.Start()
                End With
            Else
                oTxt = SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific
                oTxt.Value = pStr
            End If
        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub
    ''' <summary>
    ''' Matrix-cell overload: pColUID selects the column and pRowUID is the row passed to
    ''' Cells.Item. AsyncDelay is only forwarded as DelayBeforeSet when UseAsyncMethod is True.
    ''' </summary>
    Public Shared Sub SetValEditText(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pColUID As String, ByVal pRowUID As Integer, ByVal pStr As String, Optional ByVal UseAsyncMethod As Boolean = False, Optional ByVal AsyncDelay As Long = 0)
        Dim oTxt As SAPbouiCOM.EditText

        Dim oAsync As clsAsynchronous
        Dim oThread As System.Threading.Thread

        Try
            If UseAsyncMethod Then
                oAsync = New clsAsynchronous
                With oAsync
                    .FormUID = pFormUID
                    .ItemUID = pItemUID
                    .ColUID = pColUID
                    .RowUID = pRowUID
                    .Val = pStr
                    .DelayBeforeSet = AsyncDelay
                    oThread = New System.Threading.Thread(AddressOf .SetVal)
                    oThread.Start()
                End With
            Else
                ' The item must be a matrix and the cell an edit text; any other type fails one of
                ' the casts and is reported on the status bar.
                oTxt = CType(CType(SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific, SAPbouiCOM.Matrix).Columns.Item(pColUID).Cells.Item(pRowUID).Specific, SAPbouiCOM.EditText)
                oTxt.Value = pStr
            End If
        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub
#End Region

#Region "SetValCheckBox"
    Public Shared Sub SetValCheckBox(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pVal As Boolean)
        Dim oCheck As SAPbouiCOM.CheckBox

        Try
            oCheck = SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific
            oCheck.Checked = pVal
        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub
#End Region

#Region "SetValOption"
    Public Shared Sub SetValOption(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pVal As String)
        Dim oOption As SAPbouiCOM.OptionBtn

        Try
            oOption = SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific
            ' The string overload selects the button only when pVal equals its ValOn. Any other
            ' value sets Selected to False.
            oOption.Selected = (pVal = oOption.ValOn)
        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub
    Public Shared Sub SetValOption(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pVal As Boolean)
        Dim oOption As SAPbouiCOM.OptionBtn

        Try
            oOption = SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific
            oOption.Selected = pVal
        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub
#End Region

#Region "SetValDataSource"
    ''' <summary>
    ''' pValue is typed Object so that dates, numbers and strings can all be assigned through
    ''' ValueEx. The data source's DataType decides whether the value is formatted first.
    ''' </summary>
    Public Shared Sub SetValDataSource(ByVal pFormUID As String, ByVal pBindAlias As String, ByVal pValue As Object, Optional ByVal pShowError As Boolean = True)
        Dim oRecordSet As SAPbobsCOM.Recordset
        Dim oSBObob As SAPbobsCOM.SBObob

        Try
            Select Case SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(pBindAlias).DataType
                ' Text, date and number (short and long) sources take the value as given. Every
                ' other type goes through Format_MoneyToString with price precision, so pValue must
                ' convert with CDbl.
                Case SAPbouiCOM.BoDataType.dt_LONG_TEXT, SAPbouiCOM.BoDataType.dt_SHORT_TEXT, SAPbouiCOM.BoDataType.dt_DATE, SAPbouiCOM.BoDataType.dt_LONG_NUMBER, SAPbouiCOM.BoDataType.dt_SHORT_NUMBER
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(pBindAlias).ValueEx = pValue
                Case Else

                    ' The bridge object formats the amount the way the company displays prices,
                    ' and the formatted text comes back in the first field of the returned
                    ' Recordset.
                    oSBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)

                    oRecordSet = oSBObob.Format_MoneyToString(CDbl(pValue), SAPbobsCOM.BoMoneyPrecisionTypes.mpt_Price)

                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(pBindAlias).ValueEx = oRecordSet.Fields.Item(0).Value.ToString

                    ' Both COM objects are released once the formatted string has been written to
                    ' the data source.
                    ObsaTix.Objets.ReleaseComObject(oSBObob)
                    ObsaTix.Objets.ReleaseComObject(oRecordSet)
            End Select
        Catch ex As Exception
            ObsaTix.Objets.ReleaseComObject(oSBObob)
            ObsaTix.Objets.ReleaseComObject(oRecordSet)
            LastErrorNum = -1
            LastErrorString = ex.Message
            ' The source text includes the form UID, the alias and the attempted value, so a
            ' status message identifies exactly which assignment failed.
            LastErrorSource = "SBOTools.SetValDataSource(" & pFormUID & "," & pBindAlias & "," & pValue.ToString & ")"
            If pShowError = True Then
                StatusBarSetText(LastErrorSource & " : " & LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            End If
        End Try
    End Sub
#End Region

#End Region

#End Region
    ''' <summary>
    ''' Parses a string written with the company's separators into a Double. VB's Val only
    ''' understands "." as the decimal point, so thousand separators are stripped and the company
    ''' decimal separator is turned into ".". For example, with ThousSep "." and DecSep ",",
    ''' "1.234,5" becomes "1234,5", then "1234.5", giving 1234.5.
    ''' </summary>
    Public Shared Function SBOVal(ByVal pStr As String) As Double
        ' Static locals keep the separators for every later call, so OADM is queried only once per
        ' process. A change to the company settings is not seen until restart.
        Static CheckVariable As Boolean = False
        Static ThousSep As String = ""
        Static DecSep As String = ""
        Static ThousSepExists As Boolean = False
        Static DecSepExists As Boolean = False
        Dim oRst As SAPbobsCOM.Recordset
        If CheckVariable = False Then
            oRst = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRst.DoQuery("SELECT ""ThousSep"", ""DecSep"" FROM ""OADM""")
            If Not oRst.EoF Then
                ThousSep = oRst.Fields.Item("ThousSep").Value
                DecSep = oRst.Fields.Item("DecSep").Value
            End If
            ' A space thousands separator is not stripped because Val already ignores blanks in
            ' its input.
            If ThousSep <> "" AndAlso ThousSep <> " " Then ThousSepExists = True
            ' When the decimal separator is already ".", no replacement is needed.
            If DecSep <> "." Then DecSepExists = True
            CheckVariable = True
            ObsaTix.Objets.ReleaseComObject(oRst)
        End If
        If ThousSepExists = True Then
            If DecSepExists = True Then
                SBOVal = Val(pStr.Replace(ThousSep, "").Replace(DecSep, "."))
            Else
                SBOVal = Val(pStr.Replace(ThousSep, ""))
            End If
        Else
            If DecSepExists = True Then
                SBOVal = Val(pStr.Replace(DecSep, "."))
            Else
                SBOVal = Val(pStr)
            End If
        End If
    End Function
    ''' <summary>
    ''' Formats a Double with the company decimal separator. Str always uses "." and adds a leading
    ''' space for non-negative numbers, which Trim removes. For example, 1234.5 with DecSep ","
    ''' gives " 1234.5", which becomes "1234,5". No thousands separator is inserted.
    ''' </summary>
    Public Shared Function SBOStr(ByVal pVal As Double) As String
        ' As in SBOVal, the separator is read from OADM on the first call only and cached in
        ' static locals.
        Static CheckVariable As Boolean = False
        Static ReplaceVar As String = ""
        Static ReplaceExists As Boolean = False
        Dim DRst As SAPbobsCOM.Recordset
        If CheckVariable = False Then
            DRst = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            DRst.DoQuery("SELECT ""DecSep"" FROM ""OADM""")
            If Not DRst.EoF Then
                ReplaceVar = DRst.Fields.Item("DecSep").Value
            End If
            If ReplaceVar <> "." Then ReplaceExists = True
            CheckVariable = True
            ObsaTix.Objets.ReleaseComObject(DRst)
        End If
        If ReplaceExists = True Then
            SBOStr = Str(pVal).Replace(".", ReplaceVar).Trim
        Else
            SBOStr = Str(pVal).Trim
        End If
    End Function
#Region " ComboBoxColumn - ButtonCombo "
    ''' <summary>
    ''' The three public wrappers share _ClearCombo through late binding, since ComboBox,
    ''' ComboBoxColumn and ButtonCombo all expose ValidValues.
    ''' </summary>
    Public Shared Sub ClearComboBox(ByVal pComboBox As SAPbouiCOM.ComboBox)
        _ClearCombo(pComboBox)
    End Sub
    Public Shared Sub ClearComboBoxColumn(ByVal pComboBox As SAPbouiCOM.ComboBoxColumn)
        _ClearCombo(pComboBox)
    End Sub
    Public Shared Sub ClearButtonCombo(ByVal pButtonCombo As SAPbouiCOM.ButtonCombo)
        _ClearCombo(pButtonCombo)
    End Sub
    Private Shared Sub _ClearCombo(ByVal pCombo As Object)
        Dim vValues As Object
        Dim i As Long

        vValues = pCombo.ValidValues
        ' Count is read once and index 0 is removed that many times. Each removal shifts the
        ' remaining entries down, so a list of 3 is emptied in 3 passes. An empty list skips the
        ' loop.
        For i = vValues.Count - 1 To 0 Step -1
            vValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
        Next
        vValues = Nothing
    End Sub
#End Region
    ''' <summary>
    ''' Returns the number of the default series for the document type. The enum's numeric object
    ''' code is passed as a string in the Document parameter.
    ''' </summary>
    Public Shared Function GetDefaultSerie(ByVal TypeDoc As SAPbobsCOM.BoObjectTypes) As Integer
        Dim oCmpSrv As SAPbobsCOM.SeriesService
        Dim oseries As SAPbobsCOM.Series
        Dim oSerieDocParams As SAPbobsCOM.DocumentTypeParams
        oCmpSrv = SBOcomp.GetCompanyService().GetBusinessService(SAPbobsCOM.ServiceTypes.SeriesService)
        oseries = oCmpSrv.GetDataInterface(SAPbobsCOM.SeriesServiceDataInterfaces.ssdiSeries)
        oSerieDocParams = oCmpSrv.GetDataInterface(SAPbobsCOM.SeriesServiceDataInterfaces.ssdiDocumentTypeParams)
        oSerieDocParams.Document = CStr(CInt(TypeDoc))
        oseries = oCmpSrv.GetDefaultSeries(oSerieDocParams)
        GetDefaultSerie = oseries.Series
    End Function
    ''' <summary>
    ''' The default of -1 means no object filter, so any series with that number matches. Returns
    ''' "N/A" when no row is found, otherwise the first matching SeriesName.
    ''' </summary>
    Public Shared Function GetIntituleSerie(ByVal pSerieNum As Integer, Optional ByVal pObjectType As SAPbobsCOM.BoObjectTypes = -1) As String
        Dim oRecordSet As SAPbobsCOM.Recordset
        oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        If pObjectType = -1 Then
            oRecordSet.DoQuery("SELECT ""SeriesName"" FROM ""NNM1"" WHERE ""Series""=" & pSerieNum.ToString)
        Else
            oRecordSet.DoQuery("SELECT ""SeriesName"" FROM ""NNM1"" WHERE ""ObjectCode""=" & CInt(pObjectType).ToString & " AND ""Series""=" & pSerieNum.ToString)
        End If
        If oRecordSet.EoF Then
            GetIntituleSerie = "N/A"
        Else
            GetIntituleSerie = oRecordSet.Fields.Item("SeriesName").Value
        End If
        ObsaTix.Objets.ReleaseComObject(oRecordSet)
    End Function
    ''' <summary>
    ''' Single quotes are doubled so the text is a valid SQL string literal. With pLike True the
    ''' caller may include wildcards in pStrUnite. Returns -1 when no unit matches, otherwise the
    ''' UnitCode of the first row.
    ''' </summary>
    Public Shared Function GetUnitCode(ByVal pStrUnite As String, Optional ByVal pLike As Boolean = False) As Integer
        Dim oRecordSet As SAPbobsCOM.Recordset
        oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        If pLike = True Then
            oRecordSet.DoQuery("SELECT ""UnitCode"" FROM ""OWGT"" WHERE ""UnitDisply"" LIKE '" & Replace(pStrUnite, "'", "''") & "'")
        Else
            oRecordSet.DoQuery("SELECT ""UnitCode"" FROM ""OWGT"" WHERE ""UnitDisply""='" & Replace(pStrUnite, "'", "''") & "'")
        End If

        If oRecordSet.EoF Then
            GetUnitCode = -1
        Else
            GetUnitCode = oRecordSet.Fields.Item("UnitCode").Value
        End If
        ObsaTix.Objets.ReleaseComObject(oRecordSet)
    End Function

    ''' <summary>
    ''' Looks up a price list by name, optionally with LIKE wildcards, and returns -1 when none
    ''' matches.
    ''' </summary>
    Public Shared Function GetListNum(ByVal pIntitule As String, Optional ByVal pLike As Boolean = False) As Integer
        Dim oRecordSet As SAPbobsCOM.Recordset

        oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        If pLike = True Then
            oRecordSet.DoQuery("SELECT ""ListNum"" FROM ""OPLN"" WHERE ""ListName"" LIKE '" & Objets.StrClean(pIntitule, False) & "'")
        Else
            oRecordSet.DoQuery("SELECT ""ListNum"" FROM ""OPLN"" WHERE ""ListName"" = '" & Objets.StrClean(pIntitule, False) & "'")
        End If


        If oRecordSet.EoF Then
            GetListNum = -1
        Else
            ' The returned value is ListNum minus one, so a price list with ListNum 3 comes back
            ' as 2, and -1 cannot be confused with a found list whose ListNum is 1 or more.
            GetListNum = oRecordSet.Fields.Item(0).Value - 1
        End If
        ObsaTix.Objets.ReleaseComObject(oRecordSet)
    End Function
    ''' <summary>
    ''' No return type is declared, so the function returns Object. The default date is the Date
    ''' type's default value.
    ''' </summary>
    Public Shared Function GetItemPrice(ByVal pItemCode As String, Optional ByVal pCardCode As String = "", Optional ByVal pQte As Double = 0, Optional ByVal pDateTransaction As Date = #12:00:00 AM#)
        Dim oSBObob As SAPbobsCOM.SBObob
        Dim oRecordSet As SAPbobsCOM.Recordset

        Dim retour As Object

        oSBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)

        ' The bridge call returns a Recordset whose first field holds the price for the given
        ' item, business partner, quantity and date. The value is copied out before both COM
        ' objects are released.
        oRecordSet = oSBObob.GetItemPrice(pCardCode, pItemCode, pQte, pDateTransaction)
        retour = oRecordSet.Fields.Item(0).Value
        ObsaTix.Objets.ReleaseComObject(oSBObob)
        ObsaTix.Objets.ReleaseComObject(oRecordSet)
        Return retour
    End Function
End Class
