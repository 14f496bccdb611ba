' Copies the state of one SAP Business One DI API object (SAPbobsCOM) onto another of the same
' type by reflecting over the COM interface "I" plus the type name. The presence of a Count
' property picks one of two shapes. Plain objects copy their members one by one: the indexed
' Properties, nested sub-objects by recursion, and writable scalars. Line collections walk each
' source line with SetCurrentLine and mirror it onto a matching or newly added destination line,
' while collections named "...Fields" pair user fields by name. Every recursive call receives the
' same exclusions, log and concordance tables, so a name excluded or mapped at the top applies at
' every depth.
Imports System.Collections
Imports System.Reflection

Partial Public Class SBOTools
#Region "Publics Members"
#End Region

#Region "Objects Methods"
    ''' <summary>
    ''' Met à jour un object BOM (SBOObject) à partir d'un autre
    ''' </summary>
    ''' <param name="pObjectSource">Object de source (ByRef)</param>
    ''' <param name="pObjectDest">Object à modifier (ByRef)</param>
    ''' <param name="pTypeObjSBO">Type de l'objet (constante de SBOTools)</param>
    ''' <param name="exclusions">Liste des propriétés à ne pas modifier (in/out; pas de modif si non null)</param>
    ''' <param name="ofileLog">Fichier de Log qui va recevoir l'historique des modifs (in/out; pas de log si null)</param>
    ''' <param name="ModifOnlyOne">Arrête le traitement des sous-objets indexés dès qu'une ligne a été modifiée.</param>
    ''' <param name="pConcordanceSrc">Table de Concordance d'index possible pour l'objet source (Optionnel)</param>
    ''' <param name="pConcordanceDst">Table de Concordance d'index possible pour l'objet de destination (Optionnel)</param>
    ''' <remarks>
    ''' <para>A partir de la 7.5 de IXVINOR, les Items Price sont indexés par PriceList (pour les BOI et les BOI Simplifié)
    ''' Ainsi, si on veut faire le transfert pour un prix de l'Objet Source qui n'est pas présent, il est nécessaire d'ajouter un sous-objet ItemPrice.
    ''' En revanche, si le PriceList valorisé dans l'objet destination n'existe pas déjà dans l'objet Source, il est alors nécessaire d'utiliser une Concordance de PriceList
    ''' </para>
    ''' </remarks>
    Public Shared Sub UpdateSboObjectFromAnother(ByRef pObjectSource As Object, ByRef pObjectDest As Object, ByVal pTypeObjSBO As String, Optional ByVal exclusions As ArrayList = Nothing, Optional ByRef ofileLog As System.IO.StreamWriter = Nothing, Optional ByVal ModifOnlyOne As Boolean = False, Optional ByVal pConcordanceSrc As Hashtable = Nothing, Optional ByVal pConcordanceDst As Hashtable = Nothing)


        ' No exception leaves this sub: every failure ends in the outer handler or a member
        ' handler, so callers learn of problems only through LastErrorNum, LastErrorString and the
        ' log.
        Try
            Dim args As New Object
            Dim value As String
            Dim valuedest As Object
            Dim Modified As Boolean = False
            ' The defaults let later Contains and Hashtable lookups run without null checks; a
            ' missing key in a Hashtable simply reads as Nothing. These lists are then handed down
            ' to each recursive call.
            If (exclusions Is Nothing) Then
                exclusions = New ArrayList
            End If
            If (pConcordanceSrc Is Nothing) Then
                pConcordanceSrc = New Hashtable
            End If
            If (pConcordanceDst Is Nothing) Then
                pConcordanceDst = New Hashtable
            End If

            ' The type is resolved in the interop assembly, case-insensitively and without
            ' throwing. For example, "Items" gives "SAPbobsCOM.Items,Interop.SAPbobsCOM" and
            ' interface "IItems". An unknown name yields Nothing, so the next line fails into the
            ' outer handler.
            Dim pTypeOBjectSBO As Type = System.Type.GetType("SAPbobsCOM." & pTypeObjSBO & ",Interop.SAPbobsCOM", False, True)
            Dim pTypeOBjectSBOInterface As Type = pTypeOBjectSBO.GetInterface("I" & pTypeObjSBO)
            Dim infos As PropertyInfo
            Dim vi As Integer
            If (Not ofileLog Is Nothing) Then
                ofileLog.WriteLine("Début de la copie de l'objet de type " & pTypeObjSBO)
            End If

            ' A Count property marks a line or field collection, which takes the Else branch;
            ' anything without it is copied as a single object.
            If (pTypeOBjectSBOInterface.GetProperty("Count") Is Nothing) Then
                For Each infos In pTypeOBjectSBOInterface.GetProperties

                    ' Properties is read and written through an index argument from 1 to 64, using
                    ' the same index on both sides.
                    If (infos.Name = "Properties" AndAlso Not exclusions.Contains(infos.Name)) Then
                        Dim k As Integer = 1
                        While (k <= 64)
                            args = New Object(0) {}
                            args(0) = k
                            infos.SetValue(pObjectDest, infos.GetValue(pObjectSource, args), args)
                            If (Not ofileLog Is Nothing) Then
                                ofileLog.WriteLine("Copie de " & infos.Name & "(" & k.ToString() & ")")
                            End If
                            k += 1
                        End While
                    ElseIf infos.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso Not infos.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") AndAlso Not infos.PropertyType.ToString.EndsWith("Enum") Then
                        If Not infos.Name = "Browser" Then 'Il faudrait savoir ce qu'on en fait : un memory stream
                            If (Not exclusions.Contains(infos.Name)) Then
                                'Sous Objet
                                If (Not ofileLog Is Nothing) Then
                                    ofileLog.WriteLine("Copie du SousObjet " & infos.Name & " de l'objet " & pTypeObjSBO)
                                End If
                                Try
                                    ' The sub-object's type name is the property type with the
                                    ' namespace prefix removed. ModifOnlyOne is passed as False,
                                    ' so it only takes effect in the collection the caller named
                                    ' directly. The recursive call handles its own errors, so this
                                    ' catch mainly sees failures while reading the property.
                                    UpdateSboObjectFromAnother(infos.GetValue(pObjectSource, Nothing), infos.GetValue(pObjectDest, Nothing), infos.PropertyType.ToString().Substring("SAPbobsCOM.".Length), exclusions, ofileLog, False, pConcordanceSrc, pConcordanceDst)
                                Catch ex As Exception
                                    If (Not ofileLog Is Nothing) Then
                                        ofileLog.WriteLine("Copie du SousObjet " & infos.Name & " de l'objet " & pTypeObjSBO & " : L'objet est inaccessible.")
                                    End If
                                End Try
                            End If
                        End If
                    Else
                        ' Read-only members are skipped silently. Exclusions match by member name
                        ' alone, so one excluded name is skipped on this object and in every
                        ' sub-object.
                        If (infos.CanWrite) Then
                            If (Not exclusions.Contains(infos.Name)) Then
                                Try
                                    If (Not ofileLog Is Nothing) Then
                                        ofileLog.WriteLine("Copie du membre " & infos.Name & " de l'objet " & pTypeObjSBO)
                                    End If
                                    'Pour les indexés, il faut absolument un indexage par Titre
                                    If ((pConcordanceSrc(infos.Name) Is Nothing) OrElse (pConcordanceDst(infos.Name) Is Nothing)) Then
                                        ' Without a concordance entry for this name in both
                                        ' tables, the value is copied as is, and only when the
                                        ' late-bound comparison finds a difference. A name mapped
                                        ' in only one table is also copied as is.
                                        If infos.GetValue(pObjectDest, Nothing) <> infos.GetValue(pObjectSource, Nothing) Then
                                            infos.SetValue(pObjectDest, infos.GetValue(pObjectSource, Nothing), Nothing)
                                        End If
                                    Else
                                        ' Each concordance table maps a member name to an inner
                                        ' Hashtable. The source value, as a string, is looked up
                                        ' in xSrc, and that result is looked up in xDst. Example:
                                        ' PriceList 3 in the source, xSrc("3") = "Retail",
                                        ' xDst("Retail") = 5, so the destination receives 5.
                                        Dim xSrc As Hashtable = CType(pConcordanceSrc(infos.Name), Hashtable)
                                        Dim xDst As Hashtable = CType(pConcordanceDst(infos.Name), Hashtable)
                                        If (infos.GetValue(pObjectSource, Nothing).ToString <> "") Then
                                            ' If the source value is absent from the source table,
                                            ' value is Nothing and the next line fails. That lands
                                            ' in the member catch below, which reports it, and the
                                            ' member is left as it was.
                                            value = CStr(xSrc.Item(infos.GetValue(pObjectSource, Nothing).ToString))
                                            valuedest = xDst.Item(value.ToString)
                                            If (valuedest Is Nothing) Then
                                                ' "Index" is a marker caught by this member's
                                                ' handler below and turned into a named error.
                                                Throw New Exception("Index")
                                            End If
                                            If infos.GetValue(pObjectDest, Nothing) <> valuedest Then
                                                ' Int32 members get the mapped value parsed from its
                                                ' string form; every other type receives the mapped
                                                ' object unchanged.
                                                Select Case infos.PropertyType.Name.ToUpper
                                                    Case "INT32"
                                                        infos.SetValue(pObjectDest, Int32.Parse(CStr(valuedest)), Nothing)
                                                    Case Else
                                                        infos.SetValue(pObjectDest, valuedest, Nothing)
                                                End Select
                                            End If

                                        Else
                                            ' An empty source value bypasses the mapping. Int32
                                            ' members are left untouched, and any other type is
                                            ' cleared to an empty string.
                                            Select Case infos.PropertyType.Name.ToUpper
                                                Case "INT32"
                                                Case Else
                                                    infos.SetValue(pObjectDest, "", Nothing)
                                            End Select
                                        End If

                                    End If
                                Catch ex As Exception
                                    ' Only the "Index" marker escapes as a named error and ends
                                    ' the copy of this whole object through the outer handler. Any
                                    ' other failure on a member is reported in the LastError fields
                                    ' and the log, and the loop moves on to the next member.
                                    If (ex.Message = "Index") Then
                                        Throw New Exception("La valeur n'existe pas (" & infos.Name & ")")
                                    End If
                                    LastErrorNum = -1
                                    LastErrorString = "Une exception s'est produite lors de la copie du membre " & infos.Name & " de l'objet " & pTypeObjSBO & " : " & ex.Message
                                    If (Not ofileLog Is Nothing) Then ofileLog.WriteLine(LastErrorString)
                                End Try
                            End If
                        End If
                    End If
                Next
            Else
                'Traitement des indexés.
                'Il est nécessaire que l'objet Destination contiennent les sous-objet. Pour cela, il faut ajouter la ligne avant le traitement
                For vi = 1 To CInt(pTypeOBjectSBOInterface.GetProperty("Count").GetValue(pObjectSource, Nothing))
                    ' The source Count is read once when the loop starts. vi runs from 1, but
                    ' SetCurrentLine and Item take 0-based positions, hence vi - 1 below.
                    ' Collections whose type name ends in "Fields" go to the user-field branch.
                    If (pTypeObjSBO.EndsWith("Fields") = False) Then
                        If (Modified = True And ModifOnlyOne = True) Then
                            Return
                        End If
                        If (Not ofileLog Is Nothing) Then
                            ofileLog.WriteLine("Copie du SousObjet indéxé " & pTypeObjSBO & " (" & vi.ToString & ")")
                        End If
                        ' The same 0-based index is reused at SetCurrentLine on the destination,
                        ' so ordinary lines are paired by position.
                        args = New Object(0) {}
                        args(0) = vi - 1
                        'Iterator.
                        pTypeOBjectSBOInterface.GetMethod("SetCurrentLine").Invoke(pObjectSource, args)

                        ' For Items_Prices with a PriceList concordance on both sides, the
                        ' destination line is chosen by translated price list instead of by
                        ' position.
                        If pTypeObjSBO.EndsWith("Items_Prices") AndAlso Not pConcordanceSrc("PriceList") Is Nothing AndAlso Not pConcordanceDst("PriceList") Is Nothing Then
                            Dim xSrc As Hashtable = CType(pConcordanceSrc("PriceList"), Hashtable)
                            Dim xDst As Hashtable = CType(pConcordanceDst("PriceList"), Hashtable)


                            ' The source line's PriceList is translated through xSrc using its
                            ' string form as the key.
                            value = CStr(xSrc.Item(pTypeOBjectSBOInterface.GetProperty("PriceList").GetValue(pObjectSource, Nothing).ToString))
                            ' A price list absent from the source table has no destination line
                            ' either: the source line is skipped.
                            If value Is Nothing Then Continue For
                            Dim valueTrouve As Integer = CInt(xDst.Item(value.ToString))
                            Dim args2 As Object = New Object(0) {}
                            Dim lineMissing As Boolean = False

                            ' A linear scan moves the destination's current line until its
                            ' PriceList matches. The match test comes before the last-line test,
                            ' so a match on the final line is still used. Example: destination
                            ' lists 1, 2, 5 with valueTrouve 5 stop at k3 = 3 on a match.
                            For k3 As Integer = 1 To CInt(pTypeOBjectSBOInterface.GetProperty("Count").GetValue(pObjectDest, Nothing))
                                args2(0) = k3 - 1
                                pTypeOBjectSBOInterface.GetMethod("SetCurrentLine").Invoke(pObjectDest, args2)
                                If valueTrouve = pTypeOBjectSBOInterface.GetProperty("PriceList").GetValue(pObjectDest, Nothing) Then
                                    Exit For
                                End If
                                If k3 = pTypeOBjectSBOInterface.GetProperty("Count").GetValue(pObjectDest, Nothing) Then
                                    'La Ligne d'indexation n'existe pas dans l'objet destination : la ligne source est ignorée
                                    lineMissing = True
                                    Exit For
                                End If
                            Next
                            If lineMissing Then
                                Continue For
                            End If
                        ElseIf (pTypeOBjectSBOInterface.GetProperty("Count").GetValue(pObjectDest, Nothing) >= vi) Then
                            pTypeOBjectSBOInterface.GetMethod("SetCurrentLine").Invoke(pObjectDest, args)
                        Else
                            pTypeOBjectSBOInterface.GetMethod("Add").Invoke(pObjectDest, Nothing)
                            Modified = True
                        End If

                        'Traitement Normal.
                        For Each infos In pTypeOBjectSBOInterface.GetProperties
                            If infos.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso Not infos.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") AndAlso Not infos.PropertyType.ToString.EndsWith("Enum") Then
                                If (Not ofileLog Is Nothing) Then
                                    ofileLog.WriteLine("Copie du SousObjet indéxé " & pTypeObjSBO & " (" & vi.ToString() & ") : Copie du Sous Objet " & infos.Name)
                                End If
                                If Not exclusions.Contains(infos.Name) Then
                                    'Sous Objet
                                    Try
                                        ' The recursion works on the sub-object of the current
                                        ' line on each side, so it must run after both lines are
                                        ' positioned above.
                                        UpdateSboObjectFromAnother(infos.GetValue(pObjectSource, Nothing), infos.GetValue(pObjectDest, Nothing), infos.PropertyType.ToString().Substring("SAPbobsCOM.".Length), exclusions, ofileLog, False, pConcordanceSrc, pConcordanceDst)
                                    Catch ex As Exception
                                        If (Not ofileLog Is Nothing) Then
                                            ofileLog.WriteLine("Copie du SousObjet indéxé " & pTypeObjSBO & " (" & vi.ToString() & ") : Copie du Sous Objet " & infos.Name & "  : L'objet est inaccessible.")
                                        End If
                                    End Try
                                End If
                            Else
                                If (infos.CanWrite) Then
                                    If (Not exclusions.Contains(infos.Name)) Then
                                        Try
                                            If (Not ofileLog Is Nothing) Then
                                                ofileLog.WriteLine("Copie du SousObjet indéxé " & pTypeObjSBO & " (" & vi.ToString() & ") : membre " & infos.Name)
                                            End If
                                            If ((pConcordanceSrc(infos.Name) Is Nothing) OrElse (pConcordanceDst(infos.Name) Is Nothing)) Then
                                                ' Only a real difference sets Modified, so a line
                                                ' already equal to its source does not stop a
                                                ' ModifOnlyOne copy.
                                                If infos.GetValue(pObjectDest, Nothing) <> infos.GetValue(pObjectSource, Nothing) Then
                                                    infos.SetValue(pObjectDest, infos.GetValue(pObjectSource, Nothing), Nothing)
                                                    Modified = True
                                                End If
                                            Else
                                                Dim xSrc As Hashtable = CType(pConcordanceSrc(infos.Name), Hashtable)
                                                Dim xDst As Hashtable = CType(pConcordanceDst(infos.Name), Hashtable)
                                                If (infos.GetValue(pObjectSource, Nothing).ToString <> "") Then
                                                    value = CStr(xSrc.Item(infos.GetValue(pObjectSource, Nothing).ToString))
                                                    valuedest = xDst.Item(value.ToString)
                                                    If (valuedest Is Nothing) Then
                                                        Throw New Exception("Index")
                                                    End If
                                                    If infos.GetValue(pObjectDest, Nothing) <> valuedest Then
                                                        Select Case infos.PropertyType.Name.ToUpper
                                                            Case "INT32"
                                                                infos.SetValue(pObjectDest, Int32.Parse(CStr(valuedest)), Nothing)
                                                            Case Else
                                                                infos.SetValue(pObjectDest, valuedest, Nothing)
                                                        End Select
                                                        Modified = True
                                                    End If

                                                Else
                                                    Select Case infos.PropertyType.Name.ToUpper
                                                        Case "INT32"
                                                        Case Else
                                                            infos.SetValue(pObjectDest, "", Nothing)
                                                    End Select
                                                    ' Clearing an empty value counts as a change even
                                                    ' for Int32 members, where nothing is written.
                                                    Modified = True
                                                End If
                                            End If
                                            'Pas de traitement Cascade puisque c'est un objet indéxé.
                                        Catch ex As Exception
                                            ' In this branch a rethrown marker reaches the outer
                                            ' handler and ends the copy of all remaining lines,
                                            ' not only the current one.
                                            If (ex.Message = "Index") Then
                                                Throw New Exception("La valeur n'existe pas (" & infos.Name & ")")
                                            End If
                                            LastErrorNum = -1
                                            LastErrorString = "Une exception s'est produite lors de la copie du membre " & infos.Name & " de l'objet " & pTypeObjSBO & " : " & ex.Message
                                            If (Not ofileLog Is Nothing) Then ofileLog.WriteLine(LastErrorString)
                                        End Try
                                    End If
                                End If
                            End If
                        Next
                    Else
                        'Cas particulier de la collection des Champs définis par l'utilisateur.
                        args = New Object(0) {}
                        ' The source field is taken by position and the destination field by the
                        ' source field's name. Fields therefore pair by name whatever their order,
                        ' and a field excluded by name is never written.
                        args(0) = vi - 1
                        Dim FieldSrc As SAPbobsCOM.Field = Nothing
                        Dim FieldDest As SAPbobsCOM.Field = Nothing
                        FieldSrc = CType(pTypeOBjectSBOInterface.GetMethod("Item").Invoke(pObjectSource, args), SAPbobsCOM.Field)
                        args = New Object(0) {}
                        args(0) = FieldSrc.Name
                        If (Not ofileLog Is Nothing) Then
                            ofileLog.WriteLine("Copie du UserFields " & FieldSrc.Name)
                        End If
                        ' A field missing in the destination is ignored without a log line; a value
                        ' that the destination field refuses is reported.
                        Try
                            FieldDest = CType(pTypeOBjectSBOInterface.GetMethod("Item").Invoke(pObjectDest, args), SAPbobsCOM.Field)
                            ' The value is written only when it differs, and the exclusion test
                            ' comes after the comparison.
                            If FieldDest.Value <> FieldSrc.Value Then
                                If (Not exclusions.Contains(FieldSrc.Name)) Then
                                    FieldDest.Value = FieldSrc.Value
                                End If
                            End If

                        Catch ex As Exception
                            If Not FieldDest Is Nothing Then
                                LastErrorNum = -1
                                LastErrorString = "Une exception s'est produite lors de la copie du champ " & FieldSrc.Name & " de l'objet " & pTypeObjSBO & " : " & ex.Message
                                If (Not ofileLog Is Nothing) Then ofileLog.WriteLine(LastErrorString)
                            End If
                        End Try
                        ' Both field wrappers are handed to ObsaTix.Objets.ReleaseComObject on
                        ' every iteration, after the try, whether or not the copy succeeded.
                        If Not FieldSrc Is Nothing Then
                            ObsaTix.Objets.ReleaseComObject(FieldSrc)
                        End If
                        If Not FieldDest Is Nothing Then
                            ObsaTix.Objets.ReleaseComObject(FieldDest)
                        End If

                    End If
                Next
            End If

            ' The closing line appears only on normal completion; exceptions and the ModifOnlyOne
            ' return skip it.
            If (Not ofileLog Is Nothing) Then
                ofileLog.WriteLine("Fin de la copie de l'objet de type " & pTypeObjSBO)
            End If

        Catch ex As Exception
            ' The error is recorded and logged but never rethrown. When this call is a recursion,
            ' the parent moves on to its next member.
            LastErrorNum = -1
            LastErrorString = "Une exception s'est produite lors de la copie de l'objet " & pTypeObjSBO & " : " & ex.Message
            If (Not ofileLog Is Nothing) Then
                ofileLog.WriteLine("Une exception s'est produite lors de la copie de l'objet " & pTypeObjSBO & " : " & ex.Message)
            End If
        End Try
    End Sub

#End Region

End Class
