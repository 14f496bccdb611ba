' Manages SAP Business One metadata through the DI API (a COM library) and direct SQL. It adds and
' reads allowed values of user fields. It keeps a two-way map between DI object and property names
' and database table and field names, loaded from and saved to XML, optionally gzip-compressed and
' TripleDES-encrypted. It learns which status letters the database stores for each
' service-contract status by adding trial contracts inside rolled-back transactions, and caches
' the answer per B1 version in the @OPT1_CTR_STATUS table. A shared ADO connection is created
' lazily.
Imports SAPbobsCOM
Imports System.Text
Imports System.Xml
Imports System.IO

Partial Public Class SBOTools
    Partial Public Class DI
        Partial Public Class UserFields
            ''' <summary>
            ''' Returns True only when the value was added and saved, and False when an identical
            ''' value already exists. It throws if the field cannot be loaded or the update fails.
            ''' Each exit path releases the COM object first.
            ''' </summary>
            Public Shared Function AddValidValue(ByVal pTableID As String, ByVal pZUName As String, ByVal pValidValue As String, ByVal pDescription As String) As Boolean

                Dim lUserFieldsMD As SAPbobsCOM.UserFieldsMD = Nothing
                lUserFieldsMD = Sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

                ' GetByKey needs the numeric FieldID, so it is looked up in CUFD from the alias.
                ' The messages prepend U_, so pZUName is the alias without that prefix.
                If Not lUserFieldsMD.GetByKey(pTableID, SBOTools.GetSelect("SELECT ""FieldID"" FROM ""CUFD"" WHERE ""TableID"" = '" & ObsaTix.Objets.StrClean(pTableID, False) & "' AND ""AliasID"" = '" & ObsaTix.Objets.StrClean(pZUName, False) & "'")) Then
                    ' Released here because the throw skips the release at the end.
                    ObsaTix.Objets.ReleaseComObject(lUserFieldsMD)
                    Throw New Exception("La ZU " & pTableID & ".U_" & pZUName & " n'est pas accessible pour l'ajout d'une ValidValue")
                End If


                Dim lValidValueAlreadyExists As Boolean = False
                With lUserFieldsMD.ValidValues
                    ' A linear scan over the existing lines, comparing each line's Value with the
                    ' VB = operator.
                    For i As Integer = 0 To .Count - 1
                        .SetCurrentLine(i)
                        If .Value = pValidValue Then
                            lValidValueAlreadyExists = True
                            Exit For
                        End If
                    Next

                    If Not lValidValueAlreadyExists Then
                        ' The assignments that follow fill the line that was just added.
                        .Add()
                        .Value = pValidValue
                        .Description = pDescription

                        ' Update returns 0 on success; any other code means nothing was saved.
                        If lUserFieldsMD.Update() <> 0 Then
                            ObsaTix.Objets.ReleaseComObject(lUserFieldsMD)
                            Throw New Exception("L'élément '" & pValidValue & "' n'a pas pu être ajouté dans la ZU " & pTableID & ".U_" & pZUName)
                        End If

                        ' MsgBox blocks until the user closes it, so a successful add always needs
                        ' someone at the screen.
                        MsgBox("Ajout dans la ZU " & pTableID & ".U_" & pZUName & " de l'élément '" & pValidValue & "'", vbInformation)

                        ObsaTix.Objets.ReleaseComObject(lUserFieldsMD)
                        Return True
                    End If
                End With

                ' Reached only when the value was already present.
                ObsaTix.Objets.ReleaseComObject(lUserFieldsMD)
                Return False

            End Function

            ''' <summary>
            ''' Returns the allowed values of the field as value to description. If the table or
            ''' alias does not exist in CUFD, or the field has no allowed values, the Hashtable
            ''' is empty.
            ''' </summary>
            Public Shared Function GetValidValues(ByVal pTableID As String, ByVal pZUName As String) As Hashtable

                Using BOM As New BusinessObjectManager(Nothing)
                    Dim lRecordSet As SAPbobsCOM.Recordset = Sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    ' Joining UFD1 on both TableID and FieldID keeps only the values of the field
                    ' that has this alias.
                    lRecordSet.DoQuery("SELECT T2.""FldValue"" ,T2.""Descr"" " &
                                       "FROM CUFD T1 INNER JOIN UFD1 T2 ON T1.""TableID""=T2.""TableID"" AND T1.""FieldID""=T2.""FieldID"" " &
                                       "WHERE T1.""TableID""='" & ObsaTix.Objets.StrClean(pTableID, False) & "' AND T1.""AliasID""='" & ObsaTix.Objets.StrClean(pZUName, False) & "'")
                    Dim lHashtable As New Hashtable
                    Do Until lRecordSet.EoF
                        ' Hashtable.Add throws if the same FldValue comes back twice.
                        lHashtable.Add(lRecordSet.Fields.Item(0).Value, lRecordSet.Fields.Item(1).Value)
                        lRecordSet.MoveNext()
                    Loop
                    ' Returning inside Using still disposes BOM.
                    Return lHashtable
                End Using

            End Function
        End Class
        ''' <summary>
        ''' Holds four lookup tables, two forward and two reverse. Composite keys join names with a
        ''' dot, as Object.Property and Table.Field. For example, object Items with Table OITM and a
        ''' property ItemCode aliased ItemCode gives key Items.ItemCode and key OITM.ItemCode.
        ''' </summary>
        Public Class DIPropertyDBFieldNameMapping

            ''' <summary>
            ''' Maps a DI object name (the XML element name) to its table name.
            ''' </summary>
            Public htDIObject_TableName As New Hashtable
            ''' <summary>
            ''' The reverse of the previous table; when two objects share a table, it keeps the
            ''' first object loaded.
            ''' </summary>
            Public htTableName_DIObject As New Hashtable
            ''' <summary>
            ''' Key is Object.Property; the value is the database field name taken from the Alias
            ''' element.
            ''' </summary>
            Public htDIObjectProperty_FieldName As New Hashtable
            ''' <summary>
            ''' Key is Table.Field; the value is the bare property name.
            ''' </summary>
            Public htTableNameFieldName_DIProperty As New Hashtable

            ''' <summary>
            ''' An empty name skips loading, so the tables can be filled in code and written with
            ''' SaveFile.
            ''' </summary>
            Public Sub New(Optional ByVal pFileName As String = "")
                If pFileName <> "" Then LoadFile(pFileName)
            End Sub

            ''' <summary>
            ''' Adds to the current tables without clearing them, so loading twice merges files, and
            ''' the first entry for any key wins. Expects Objects, then one element per object with
            ''' a Table attribute, then Property elements with a Name attribute and an Alias child.
            ''' A missing root, attribute or Alias makes the code raise NullReferenceException.
            ''' </summary>
            Public Sub LoadFile(ByVal pFileName As String)

                Dim lDIObject, lPropertyName, lFieldName, lTableName As String
                Dim lXmlDoc As New XmlDocument

                ' EndsWith here is case-sensitive. Encrypted files are decrypted and decompressed
                ' with SBOTools._K and passed through StrCleanInnerXML before parsing.
                If pFileName.EndsWith(".o1dimap") Then
                    lXmlDoc.LoadXml(ObsaTix.Objets.StrCleanInnerXML(GzFileToStr(pFileName, DecryptPassword:=SBOTools._K), False))
                Else
                    lXmlDoc.Load(pFileName)
                End If

                For Each lNode As XmlNode In lXmlDoc.SelectSingleNode("/Objects").ChildNodes
                    lDIObject = lNode.Name
                    lTableName = lNode.Attributes("Table").Value
                    ' The ContainsKey guards make repeated keys keep their first value instead of
                    ' making Add throw.
                    If Not htDIObject_TableName.ContainsKey(lDIObject) Then htDIObject_TableName.Add(lDIObject, lTableName)
                    If Not htTableName_DIObject.ContainsKey(lTableName) Then htTableName_DIObject.Add(lTableName, lDIObject)

                    For Each lProperty As XmlNode In lNode.SelectNodes("Property")
                        lPropertyName = lProperty.Attributes("Name").Value
                        lFieldName = lProperty.SelectSingleNode("Alias").InnerText
                        If Not htDIObjectProperty_FieldName.ContainsKey(lDIObject & "." & lPropertyName) Then htDIObjectProperty_FieldName.Add(lDIObject & "." & lPropertyName, lFieldName)
                        If Not htTableNameFieldName_DIProperty.ContainsKey(lTableName & "." & lFieldName) Then htTableNameFieldName_DIProperty.Add(lTableName & "." & lFieldName, lPropertyName)
                    Next
                Next
            End Sub

            ''' <summary>
            ''' Builds the XML only from htDIObject_TableName and htDIObjectProperty_FieldName,
            ''' because LoadFile rebuilds the two reverse tables. Elements come out in Hashtable
            ''' enumeration order, not insertion order.
            ''' </summary>
            Public Sub SaveFile(ByVal pFileName As String)
                Dim lPropertyName, lFieldName As String
                Dim lXmlDoc As New XmlDocument
                Dim lXmlElt, lXmlElt2, lXmlElt3 As XmlNode
                Dim lXmlAtt, lXmlAtt2 As XmlAttribute


                ' The utf-16 declaration matches the UTF-16 encoding StrToGzFile uses, and it
                ' decides the encoding XmlDocument.Save writes.
                lXmlDoc.LoadXml("<?xml version=""1.0"" encoding=""utf-16""?><Objects></Objects>")

                For Each lDIObject As String In htDIObject_TableName.Keys
                    ' The object name becomes the element name, so it must be a valid XML name.
                    lXmlElt = lXmlDoc.CreateNode(XmlNodeType.Element, lDIObject, "")
                    lXmlAtt = lXmlDoc.CreateAttribute("Table")
                    lXmlAtt.Value = htDIObject_TableName(lDIObject)
                    lXmlElt.Attributes.Append(lXmlAtt)

                    ' Every property key is scanned once per object. The trailing dot in the
                    ' prefix stops object Item from matching Items.Code.
                    For Each lKey As String In htDIObjectProperty_FieldName.Keys
                        If lKey.StartsWith(lDIObject & ".") Then
                            ' The property name is everything after the first dot of the key.
                            lPropertyName = lKey.Substring(lKey.IndexOf(".") + 1)
                            lFieldName = htDIObjectProperty_FieldName(lKey)

                            lXmlElt2 = lXmlDoc.CreateNode(XmlNodeType.Element, "Property", "")
                            lXmlAtt2 = lXmlDoc.CreateAttribute("Name")
                            lXmlAtt2.Value = lPropertyName
                            lXmlElt2.Attributes.Append(lXmlAtt2)

                            lXmlElt3 = lXmlDoc.CreateNode(XmlNodeType.Element, "Alias", "")
                            lXmlElt3.InnerText = lFieldName
                            lXmlElt2.AppendChild(lXmlElt3)
                            lXmlElt.AppendChild(lXmlElt2)
                        End If
                    Next

                    lXmlDoc.SelectSingleNode("Objects").AppendChild(lXmlElt)
                Next

                If pFileName.EndsWith(".o1dimap") Then
                    ' Writes the encrypted gzip file, then reads and parses it back. A file that
                    ' cannot be decoded therefore fails here rather than at the next LoadFile.
                    StrToGzFile(ObsaTix.Objets.StrCleanInnerXML(lXmlDoc.InnerXml, False), pFileName, EncryptPassword:=SBOTools._K)
                    lXmlDoc.LoadXml(ObsaTix.Objets.StrCleanInnerXML(GzFileToStr(pFileName, DecryptPassword:=SBOTools._K), False))
                Else
                    lXmlDoc.Save(pFileName)
                End If

            End Sub

            Public Function GetTableName(ByVal pDIObjectName As String) As String
                ' The Hashtable indexer returns Nothing for an unknown key, so this getter and the
                ' three after it return Nothing instead of throwing.
                Return htDIObject_TableName(pDIObjectName)
            End Function

            Public Function GetTableNameFromObjectID(ByVal pObjectID As Integer) As String
                ' Enum.GetName gives the member name, for example oItems, and Substring(1) drops
                ' the leading character to give Items. This fits element names written without it.
                ' A number that is not a defined member makes GetName return Nothing, and
                ' Substring then throws.
                Return htDIObject_TableName(System.Enum.GetName(GetType(SAPbobsCOM.BoObjectTypes), pObjectID).Substring(1))
            End Function

            Public Function GetDIObjectName(ByVal pTableName As String) As String
                Return htTableName_DIObject(pTableName)
            End Function

            Public Function GetDBFieldName(ByVal pDIObjectName As String, ByVal pDIPropertyName As String) As String
                ' Same key format LoadFile builds.
                Dim lKey As String = pDIObjectName & "." & pDIPropertyName
                Return htDIObjectProperty_FieldName(lKey)
            End Function

            Public Function GetDIPropertyName(ByVal pTableName As String, ByVal pFieldName As String) As String
                ' Same key format LoadFile builds.
                Dim lKey As String = pTableName & "." & pFieldName
                Return htTableNameFieldName_DIProperty(lKey)
            End Function

            ''' <summary>
            ''' Reverses BytesToGzFile. With no password, it decompresses straight from the file.
            ''' With a password, it reads the whole file, decrypts it with TripleDES, then
            ''' decompresses it from memory. Either way the returned array is trimmed to exactly the
            ''' decompressed length.
            ''' </summary>
            Private Shared Function GzFileToBytes(ByVal pSourceFile As String, Optional ByVal DecryptPassword As String = "") As Byte()


                Dim lGzip As Compression.GZipStream = Nothing
                Dim lFileInfo As FileInfo
                Dim lLoadedDataReadLen As Integer
                Dim lLoadedData As Byte()
                Dim lSourceFile As System.IO.FileStream = Nothing

                ' ISO-8859-1 maps each character to one byte, so the MD5 text turns into key bytes
                ' one for one.
                Dim lEncoding As Encoding = Encoding.GetEncoding("ISO-8859-1")

                Try

                    If DecryptPassword = "" Then
                        lSourceFile = New System.IO.FileStream(pSourceFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                        lGzip = New Compression.GZipStream(lSourceFile, Compression.CompressionMode.Decompress)
                        lFileInfo = New FileInfo(pSourceFile)
                        ' ReDim takes an upper bound, so a 1000-byte file gives a 20001-byte first
                        ' buffer. ReadAllBytesFromStream grows it when more data arrives.
                        ReDim lLoadedData(Convert.ToInt32(lFileInfo.Length) * 20)
                        lLoadedDataReadLen = ReadAllBytesFromStream(lGzip, lLoadedData)
                        If lSourceFile IsNot Nothing Then lSourceFile.Close()
                        If lGzip IsNot Nothing Then lGzip.Close()
                    Else

                        ' Key derivation must match BytesToGzFile exactly, or encrypted files
                        ' cannot be read.
                        Dim Types As String = ObsaTix.Objets.MD5("¨$" & DecryptPassword & "¤ ", False)
                        Dim Iv As Byte() = {&H4, &H8, &H2D, &H36, &H1B, &HC0, &H63, &H1C}
                        Dim TypesB As Byte() = lEncoding.GetBytes(Types)

                        lSourceFile = New System.IO.FileStream(pSourceFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                        ' ReDim with the file length as upper bound gives one extra byte. The
                        ' Write below passes Length - 1, so exactly the file's bytes are
                        ' decrypted: 1024 of a 1025-byte array.
                        ReDim lLoadedData(CInt(lSourceFile.Length))
                        lSourceFile.Read(lLoadedData, 0, CInt(lSourceFile.Length))

                        Dim lTripleDes As New Security.Cryptography.TripleDESCryptoServiceProvider
                        Dim lDecrypter As Security.Cryptography.ICryptoTransform = lTripleDes.CreateDecryptor(TypesB, Iv)
                        Dim lMemoryStream As New System.IO.MemoryStream
                        Dim lCryptoStream As New Security.Cryptography.CryptoStream(lMemoryStream, lDecrypter, Security.Cryptography.CryptoStreamMode.Write)
                        lCryptoStream.Write(lLoadedData, 0, lLoadedData.Length - 1)
                        ' FlushFinalBlock processes the last block and its padding; a wrong key or
                        ' damaged file usually raises a CryptographicException here.
                        lCryptoStream.FlushFinalBlock()
                        ' Rewound so the gzip reader starts at the first decrypted byte.
                        lMemoryStream.Position = 0

                        lGzip = New Compression.GZipStream(lMemoryStream, Compression.CompressionMode.Decompress)
                        ' A deliberately tiny buffer; ReadAllBytesFromStream enlarges it to 4096
                        ' and doubles it as needed.
                        ReDim lLoadedData(1)
                        ReadAllBytesFromStream(lGzip, lLoadedData)

                        lCryptoStream.Close()
                        lGzip.Close()
                        If lSourceFile IsNot Nothing Then lSourceFile.Close()
                    End If

                    Return lLoadedData
                Catch ex As Exception
                    If lSourceFile IsNot Nothing Then lSourceFile.Close()
                    If lGzip IsNot Nothing Then lGzip.Close()
                    ' Throw alone rethrows the original exception with its stack after the streams
                    ' are closed.
                    Throw
                End Try
            End Function
            Private Shared Function GzFileToStr(ByVal pSourceFile As String, Optional ByVal DecryptPassword As String = "") As String
                Dim lUniCode As New UnicodeEncoding()
                ' Decoded as UTF-16 little-endian, matching the bytes StrToGzFile writes.
                Return lUniCode.GetString(GzFileToBytes(pSourceFile, DecryptPassword))
            End Function
            ''' <summary>
            ''' Reads in 4096-byte chunks at the current fill offset, and doubles the buffer
            ''' whenever fewer than 4096 bytes remain free. It then trims the buffer, passed ByRef,
            ''' to the bytes read and returns that count. Example: 4096 grows to 8192 after the
            ''' first full chunk; a 5000-byte stream ends trimmed to 5000. readLen and totalLen
            ''' always hold the same value.
            ''' </summary>
            Private Shared Function ReadAllBytesFromStream(ByVal stream As Compression.GZipStream, ByRef buffer As Byte()) As Integer
                Dim len As Integer
                Dim readLen As Integer = 0
                Dim totalLen As Integer = 0
                len = 0

                ' Makes sure the first 4096-byte Read fits, since Read throws when the count
                ' exceeds the space left.
                If buffer.Length < 4096 Then Array.Resize(buffer, 4096)

                Do
                    len = stream.Read(buffer, readLen, 4096)

                    If len = 0 Then Exit Do
                    readLen += len
                    totalLen += len

                    ' Guarantees room for the next full chunk before Read is called again.
                    If buffer.Length < (readLen + 4096) Then
                        Array.Resize(buffer, 2 * buffer.Length)
                    End If
                Loop

                ' An empty stream yields a zero-length array.
                Array.Resize(buffer, totalLen)

                Return totalLen
            End Function

            ''' <summary>
            ''' Encodes as UTF-16 so GzFileToStr can decode the bytes symmetrically. The ByRef
            ''' argument is not modified.
            ''' </summary>
            Private Shared Sub StrToGzFile(ByRef pStr As String, ByVal pDestinationFile As String, Optional ByVal EncryptPassword As String = "")

                Dim lUniCode As New UnicodeEncoding()
                Dim lLoadedData As Byte() = lUniCode.GetBytes(pStr)

                BytesToGzFile(lLoadedData, pDestinationFile, EncryptPassword)

            End Sub


            ''' <summary>
            ''' Compresses, then encrypts when a password is given; GzFileToBytes undoes these steps
            ''' in the opposite order. FileMode.Create overwrites any existing file.
            ''' </summary>
            Private Shared Sub BytesToGzFile(ByRef pBytes As Byte(), ByVal pDestinationFile As String, Optional ByVal EncryptPassword As String = "")

                Dim lDestinationFileStream As FileStream
                Dim lCompressedData As Byte()
                Dim lEncoding As Encoding = Encoding.GetEncoding("ISO-8859-1")
                lCompressedData = pBytes
                Dim lGzip As Compression.GZipStream = Nothing

                If EncryptPassword = "" Then
                    lDestinationFileStream = Nothing
                    lDestinationFileStream = New FileStream(pDestinationFile, FileMode.Create, FileAccess.Write, FileShare.Read)
                    lGzip = New Compression.GZipStream(lDestinationFileStream, Compression.CompressionMode.Compress)
                    lGzip.Write(lCompressedData, 0, lCompressedData.Length)
                    If lGzip IsNot Nothing Then lGzip.Close()
                    If lDestinationFileStream IsNot Nothing Then lDestinationFileStream.Close()
                Else

                    '' Ecriture vers un GZip en mémoire
                    Dim lMemoryStream As New MemoryStream
                    Dim lGzip2 As Compression.GZipStream = New Compression.GZipStream(lMemoryStream, Compression.CompressionMode.Compress)
                    lGzip2.Write(lCompressedData, 0, lCompressedData.Length)
                    lGzip2.Flush()
                    ' Closing the gzip stream writes its trailer, and MemoryStream.ToArray still
                    ' works after the GZipStream has closed it.
                    lGzip2.Close()
                    lCompressedData = lMemoryStream.ToArray()

                    '' Ecriture vers un Encryptstream
                    Dim Types As String = ObsaTix.Objets.MD5("¨$" & EncryptPassword & "¤ ", False)

                    Dim Iv As Byte() = {&H4, &H8, &H2D, &H36, &H1B, &HC0, &H63, &H1C}
                    Dim TypesB As Byte() = lEncoding.GetBytes(Types)

                    Dim lTripleDes As New Security.Cryptography.TripleDESCryptoServiceProvider
                    Dim lEncrypter As Security.Cryptography.ICryptoTransform = lTripleDes.CreateEncryptor(TypesB, Iv)
                    lDestinationFileStream = New FileStream(pDestinationFile, FileMode.Create, FileAccess.Write, FileShare.Read)
                    Dim lEncrypStream As New Security.Cryptography.CryptoStream(lDestinationFileStream, lEncrypter, Security.Cryptography.CryptoStreamMode.Write)
                    lEncrypStream.Write(lCompressedData, 0, lCompressedData.Length)
                    ' Writes the final padded block before the file is closed.
                    lEncrypStream.FlushFinalBlock()
                    lDestinationFileStream.Close()
                    lEncrypStream.Close()
                    lMemoryStream.Close()
                End If

            End Sub
        End Class
        Public Class ServiceContracts

            Public Shared Function CheckInstall(Optional ByVal pAskUserConfirmation As Boolean = True, Optional ByVal pWaitForB1Notif As Boolean = True, Optional ByVal pUseB1ProgressBar As Boolean = True, Optional ByVal pUseB1StatusBar As Boolean = True, Optional ByVal pWinFormProgressBar As Windows.Forms.ProgressBar = Nothing, Optional ByVal pWinFormLabel As Windows.Forms.Label = Nothing) As Boolean

                Dim lReturnValue As Boolean = SBOTools.CheckInstall(My.Application.Info.DirectoryPath & "\DI_ServiceContracts.o1umd", pAskUserConfirmation, pWaitForB1Notif, pUseB1ProgressBar, pUseB1StatusBar, pWinFormProgressBar, pWinFormLabel)
                Dim lNewRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                lNewRecordSet.DoQuery("SELECT 1 from ""@OPT1_CTR_STATUS"" ")
                If lNewRecordSet.EoF Then lNewRecordSet.DoQuery("Insert into ""@OPT1_CTR_STATUS"" (""Code"", ""Name"") values ('1','1')")
                ObsaTix.Objets.ReleaseComObject(lNewRecordSet)
                Return lReturnValue
            End Function


            ''' <summary>
            ''' Returns the number cached for the requested status; the row read here is written by
            ''' UpdateCtrStatuts. The Static locals keep the values for the life of the process once
            ''' loaded. If no row exists even after UpdateCtrStatuts, they stay -1 and the next call
            ''' queries again. A status outside the four cases returns Nothing, which is 0 as an
            ''' Integer.
            ''' </summary>
            Public Shared Function GetEnumValueForStatut(ByVal pRequiredStatus As BoSvcContractStatus) As Integer
                Static ScsApproved As Integer = -1
                Static ScsFrozen As Integer = -1
                Static ScsDraft As Integer = -1
                Static ScsTerminated As Integer = -1

                If ScsApproved = -1 Then
                    Dim lNewRecordSet As SAPbobsCOM.Recordset
                    lNewRecordSet = SbOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    ' The row is matched on the B1 version as text, so a version change triggers a
                    ' new probe.
                    lNewRecordSet.DoQuery("SELECT * from ""@OPT1_CTR_STATUS"" where ""U_B1Version""='" & SbOcomp.Version.ToString() & "' ")
                    ' When a transaction was open, UpdateCtrStatuts throws after saving the row,
                    ' so the second query runs only when no transaction was pending.
                    If lNewRecordSet.EoF Then UpdateCtrStatuts()
                    lNewRecordSet.DoQuery("SELECT * from ""@OPT1_CTR_STATUS"" where ""U_B1Version""='" & SbOcomp.Version.ToString() & "' ")
                    If Not lNewRecordSet.EoF Then
                        ScsDraft = lNewRecordSet.Fields.Item("U_DraftValue").Value
                        ScsFrozen = lNewRecordSet.Fields.Item("U_FrozenValue").Value
                        ScsApproved = lNewRecordSet.Fields.Item("U_ApprovedValue").Value
                        ScsTerminated = lNewRecordSet.Fields.Item("U_TerminatedValue").Value
                    End If
                    ObsaTix.Objets.ReleaseComObject(lNewRecordSet)
                End If
                Select Case pRequiredStatus
                    Case SAPbobsCOM.BoSvcContractStatus.scs_Approved
                        Return ScsApproved
                    Case SAPbobsCOM.BoSvcContractStatus.scs_Draft
                        Return ScsDraft
                    Case SAPbobsCOM.BoSvcContractStatus.scs_Frozen
                        Return ScsFrozen
                    Case SAPbobsCOM.BoSvcContractStatus.scs_Terminated
                        Return ScsTerminated
                End Select
                Return Nothing
            End Function

            ''' <summary>
            ''' Probes each of the four statuses with CheckEffectiveStatut, then rewrites the table
            ''' as a single row with Code 1. That row holds the current version and the value for
            ''' each stored status letter. Dictionary.Add throws if two statuses produce the same
            ''' letter. A letter other than D, F, A or T leaves its column unset.
            ''' </summary>
            Private Shared Sub UpdateCtrStatuts()
                Dim lCommande As String
                Dim lKey As String
                Dim lInTransaction As Boolean = False
                Dim lDico As New System.Collections.Generic.Dictionary(Of String, Integer)

                ' CheckEffectiveStatut starts and rolls back its own transactions, so any open
                ' transaction is rolled back here, losing its work. The exception at the end then
                ' tells the user to run the process again.
                If SbOcomp.inTransaction Then
                    lInTransaction = True
                    SbOcomp.EndTransaction(BoWfTransOpt.wf_RollBack)
                End If
                ' The key is the letter the database stored for the contract; the value is the
                ' number GetEnumValueForStatut will return. For example, if the Approved trial
                ' stores A, U_ApprovedValue becomes 0.
                lDico.Add(CheckEffectiveStatut((BoSvcContractStatus.scs_Approved)), 0)
                lDico.Add(CheckEffectiveStatut((BoSvcContractStatus.scs_Draft)), 2)
                lDico.Add(CheckEffectiveStatut((BoSvcContractStatus.scs_Frozen)), 1)
                lDico.Add(CheckEffectiveStatut((BoSvcContractStatus.scs_Terminated)), 3)
                ' Deleting before inserting leaves exactly one row.
                SBOTools.SQLExec("DELETE FROM ""@OPT1_CTR_STATUS""")
                SBOTools.SQLExec("Insert into ""@OPT1_CTR_STATUS"" (""Code"", ""Name"") values ('1','1')")
                lCommande = "Update ""@OPT1_CTR_STATUS"" set U_B1Version='" & SbOcomp.Version.ToString() & "' "

                For Each lKey In lDico.Keys
                    Select Case lKey
                        Case "D"
                            lCommande &= ", U_DraftValue=" & lDico.Item(lKey).ToString()
                        Case "F"
                            lCommande &= ", U_FrozenValue=" & lDico.Item(lKey).ToString()
                        Case "A"
                            lCommande &= ", U_ApprovedValue=" & lDico.Item(lKey).ToString()
                        Case "T"
                            lCommande &= ", U_TerminatedValue=" & lDico.Item(lKey).ToString()
                    End Select
                Next lKey
                SBOTools.SQLExec(lCommande)
                ' Thrown only after the table is updated, so the next attempt finds the cached
                ' row.
                If lInTransaction Then Throw New System.Exception("Transaction interrompue. Veuillez relancer le traitement")
            End Sub


            ''' <summary>
            ''' Inside a transaction, it adds a regular customer contract with the requested status,
            ''' using the first customer not frozen for use. It reads back the status OCTR stored,
            ''' then always rolls back so no contract persists. If Add fails, it retries once with a
            ''' termination date. If the retry also fails, it throws the DI error text.
            ''' </summary>
            Private Shared Function CheckEffectiveStatut(ByVal pStatus As BoSvcContractStatus, Optional pWithTermination As Boolean = False) As String

                Dim lContractID As Integer


                SBOtools.Sbocomp.StartTransaction()

                Try
                    Dim lServiceContracts As SAPbobsCOM.ServiceContracts = SBOTools.Sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
                    lServiceContracts.ServiceType = SAPbobsCOM.BoServiceTypes.bst_Regular
                    lServiceContracts.StartDate = Now
                    lServiceContracts.EndDate = Now
                    lServiceContracts.CustomerCode = SBOTools.GetSelect("SELECT TOP 1 ""CardCode"" from OCRD where ""CardType""='C' and ""FrozenFor"" = 'N'")
                    lServiceContracts.ContractType = SAPbobsCOM.BoContractTypes.ct_Customer
                    lServiceContracts.Status = pStatus
                    If pWithTermination Then lServiceContracts.TerminationDate = Now
                    If lServiceContracts.Add <> 0 Then
                        If SBOtools.Sbocomp.inTransaction Then SBOtools.Sbocomp.EndTransaction(BoWfTransOpt.wf_RollBack)
                        If pWithTermination Then
                            Throw New System.Exception(SBOtools.Sbocomp.GetLastErrorDescription)
                        Else
                            ' The recursive call passes True, so there are at most two attempts,
                            ' each starting its own transaction.
                            Return CheckEffectiveStatut(pStatus, True)
                        End If
                    End If
                    lContractID = SBOtools.Sbocomp.GetNewObjectKey
                    ' Assigning the function name sets the return value. The read runs before the
                    ' rollback, so it sees the uncommitted contract.
                    CheckEffectiveStatut = SBOTools.GetSelect("SELECT ""Status"" from OCTR where ""ContractId"" = " & lContractID.ToString)
                    If SBOtools.Sbocomp.inTransaction Then SBOtools.Sbocomp.EndTransaction(BoWfTransOpt.wf_RollBack)
                Catch ex As System.Exception
                    ' Rolls back on any failure so no trial contract is left behind.
                    If SBOtools.Sbocomp.inTransaction Then SBOtools.Sbocomp.EndTransaction(BoWfTransOpt.wf_RollBack)
                    Throw
                End Try

            End Function
        End Class
    End Class

    Partial Public Class ADO

        ''' <summary>
        ''' Shared by every caller; VerifCnx creates it on first use.
        ''' </summary>
        Public Shared ADOcnSBO As ADODB.Connection = Nothing

        ''' <summary>
        ''' Call before using ADOcnSBO; the connection is created only while the field is Nothing.
        ''' </summary>
        Public Shared Sub VerifCnx()
            If ADOcnSBO Is Nothing Then ADOcnSBO = SBOTools.GetADOcnx()
        End Sub


        ''' <summary>
        ''' Semicolon-separated list of Table.Field entries.
        ''' </summary>
        Private Const FieldSBO As String = "@IXVINOR_DVTC_DFEVTS.U_action;@IXVINOR_DVTC_PARAMS.U_ReqSqlInfosItem"
        Private Const FieldWebConnect As String = "Flux.PreSAPAction;Flux.PostSAPAction"
        Private Const FieldCrystalBox As String = "CRExports.EmailsSQL;CRExports.AfterScriptOnSuccess;CRExports.AfterScriptOnError"

    End Class
End Class
