Imports System.IO
Imports System.Reflection

Partial Public Class SBOTools

    ''Variables Erreur

    ''' <summary>
    '''     Compare un Objet SAP avec un autre
    ''' </summary>
    ''' <param name="pObjectSource"></param>
    ''' <param name="pObjectDest"></param>
    ''' <returns>True ou False</returns>
    ''' <remarks></remarks>
    Public Shared Function CompareSboObjectFromAnother(ByRef pObjectSource As Object, ByRef pObjectDest As Object, ByVal pTypeObjSBO As String, Optional ByVal exclusions As ArrayList = Nothing, Optional ByRef ofileLog As StreamWriter = Nothing, Optional pConcordanceSrc As Collections.Hashtable = Nothing, Optional pConcordanceDst As Collections.Hashtable = Nothing, Optional pConcordanceDstReverse As Collections.Hashtable = Nothing) As Boolean

        ' Returns True when both objects match on every compared property, line and field. Header
        ' types are told apart from collections by whether their interface has a Count property.
        Try
            Dim val_ClesourceValue, val_ClesourceValue_rev As String
            Dim val_DestHT, val_SourceHT, val_DestHT_rev As Collections.Hashtable
            Dim PropInfo As PropertyInfo
            Dim Index, CountLIneValueSrc As Integer
            Dim valDst As Object
            Dim val_TypeFields As Type
            Dim css As Object
            Dim oFieldDest, oFieldSrc As SAPbobsCOM.Field
            Dim NoError As Boolean = True  ''True=pas d'erreur , False = Erreur
            css = New Object()

            ' A missing exclusion list becomes empty so that Contains can be called everywhere
            ' below.
            If exclusions Is Nothing Then exclusions = New ArrayList()

            val_ClesourceValue = ""
            val_ClesourceValue_rev = ""

            '' Instanciation des objects
            If pConcordanceSrc Is Nothing Then pConcordanceSrc = New Collections.Hashtable()
            ' Empty tables make each lookup return Nothing, so the concordance paths are simply
            ' not taken.
            If pConcordanceDst Is Nothing Then pConcordanceDst = New Collections.Hashtable()
            If pConcordanceDstReverse Is Nothing Then pConcordanceDstReverse = New Collections.Hashtable()
            ' The type is looked up without throwing and ignoring case. An unknown name gives
            ' Nothing, the next line then raises an exception, and the outer Catch logs it and
            ' returns False.
            val_TypeFields = Type.GetType("SAPbobsCOM." & pTypeObjSBO & ",Interop.SAPbobsCOM", False, True)

            '' ---> Analyse du type actuel
            '' S'il possède un attribut COunt ; c'est que sa structure peut-etre traité comme un tableau
            ' ---> s'il n'existe pas c'est un header ou une ligne
            If val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty("Count") Is Nothing Then
                ''*** Je teste le header ***
                '' Vérification si c'est la collection de propriétés
                For Each PropInfo In val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperties
                    '' -- Si c'est la collection de propriétés
                    If PropInfo.Name = "Properties" AndAlso Not exclusions.Contains(PropInfo.Name) Then

                        '' ** récupération du pointeur sur le header ***
                        Index = 1
                        ' The indexed Properties are read for indices 1 through 64 inclusive, so
                        ' every index from 1 to 64 is compared on both objects.
                        Do
                            ' ReDim turns css into a one-element array, which GetValue takes as
                            ' the index argument of the indexed property.
                            ReDim css(0)
                            css(0) = Index
                            '' -- Si la valeur de la source est diff de la dest
                            If val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectDest, css) <> val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectSource, css) Then
                                ''Création OU mise à jour d'un enregistrement dans la base cible
                                If Not ofileLog Is Nothing Then
                                    ' Each difference is written as
                                    ' Name(index);'source';'destination'. Carriage returns in
                                    ' values become spaces, while line feeds are left as they are.
                                    ofileLog.WriteLine(PropInfo.Name & "(" & Index.ToString & ");'" & val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectSource, css).ToString.Replace(vbCr, " ") & "';'" & val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectDest, css).ToString.Replace(vbCr, " ") & "'")
                                    NoError = False
                                Else
                                    ' Without a log the first difference ends the whole
                                    ' comparison. With a log every difference is written and the
                                    ' result becomes False at the end.
                                    Return False
                                End If
                            End If
                            Index += 1
                        Loop While Index <= 64

                        '** Est ce un champ simple ?
                    ElseIf PropInfo.PropertyType.ToString.StartsWith("SAPbobsCOM") _
                                 AndAlso Not PropInfo.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") _
                                 AndAlso Not PropInfo.PropertyType.ToString.StartsWith("SAPbobsCOM.ItemTypeEnum") _
                                 AndAlso PropInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "OperationCode347Enum" _
                                 AndAlso PropInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "DiscountGroupBaseObjectEnum" _
                                 AndAlso PropInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "DiscountGroupRelationsEnum" _
                                 AndAlso PropInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "ShaamGroupEnum" _
                                 AndAlso PropInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "AssesseeTypeEnum" Then
                        '' ** Sinon + distingue différent type de propriété
                        '' * On ne traite pas l'exception *
                        If PropInfo.Name <> "Browser" AndAlso Not exclusions.Contains(PropInfo.Name) Then

                            'Création OU mise à jour d'un enregistrement dans la base de l'objet Document et ses lignes
                            Try
                                Dim oSrcObj, oDstObj As Object
                                oSrcObj = val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectSource, Nothing)
                                oDstObj = val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectDest, Nothing)
                                ' Sub-objects are compared recursively with the same exclusions
                                ' and log. A False result counts as a difference here.
                                If Not CompareSboObjectFromAnother(oSrcObj, oDstObj, PropInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length), exclusions, ofileLog, pConcordanceSrc, pConcordanceDst, pConcordanceDstReverse) Then
                                    If ofileLog Is Nothing Then Return False
                                    NoError = False
                                End If
                            Catch ex As Exception

                            End Try
                        End If

                    ElseIf PropInfo.CanWrite AndAlso Not exclusions.Contains(PropInfo.Name) Then

                        'Création OU mise à jour d'un enregistrement dans la base
                        '' ********  Propriétés simples avec Concordance ******
                        Try
                            ' The mapped comparison is used only when all three tables have an
                            ' entry for this property name. Otherwise the raw values are compared
                            ' directly.
                            If pConcordanceSrc(PropInfo.Name) IsNot Nothing AndAlso pConcordanceDst(PropInfo.Name) IsNot Nothing AndAlso pConcordanceDstReverse(PropInfo.Name) IsNot Nothing Then GoTo CompareWithConcordance

                            '' ---------- Propriétés simples sans Concordance ---------
                            '' Dans le document courant, y a t il une differente entre source et dest ?
                            If val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectDest, Nothing) <> val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectSource, Nothing) Then
                                ''Création OU mise à jour d'un enregistrement dans la base cible
                                If Not ofileLog Is Nothing Then
                                    ofileLog.WriteLine(PropInfo.Name & ";'" & val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectSource, Nothing).ToString.Replace(vbCr, " ") & "';'" & val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectDest, Nothing).ToString.Replace(vbCr, " ") & "'")
                                    NoError = False
                                Else
                                    Return False
                                End If
                            End If
' Ends the unmapped path so that control cannot fall through into the concordance block below.
Lc:
                            ' Leaves the property without reaching the concordance block, which is
                            ' entered only through the GoTo above.
                            Continue For

                            '' *** ---- Propriétés avec définition de concordance d'index ----- ***
CompareWithConcordance:
                            '~~' récupération de l'équivalence de l'index source
                            ''' -- Dans le document courant, y a t il une differente entre source et dest ?
                            ''' 
                            ''~ récupération de la Hashtable pour ce champs dans
                            ''~ la source et déterminer l'index de la valeur courante
                            val_SourceHT = pConcordanceSrc(PropInfo.Name)
                            val_DestHT = pConcordanceDst(PropInfo.Name)
                            val_DestHT_rev = pConcordanceDstReverse(PropInfo.Name)
                            ' Hashtable keys are matched by value and type, so the source table
                            ' must be keyed by the string form of the source value. For example,
                            ' source "3" maps to key "A", the destination table maps "A" to "5",
                            ' and the destination must then hold "5".
                            val_ClesourceValue = val_SourceHT(val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectSource, Nothing).ToString)
                            ' The reverse table turns the destination's current value back into a
                            ' key. It only feeds the log text, so a missing entry leaves it
                            ' Nothing and does not affect the result.
                            val_ClesourceValue_rev = val_DestHT_rev(val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectDest, Nothing).ToString)
                            ''? Quelle valeur a t on pour cette clé dans la destination
                            valDst = If(val_ClesourceValue Is Nothing, Nothing, val_DestHT(val_ClesourceValue))
                            ''' -- Dans le document courant, y a t il une differente entre source et dest ?

                            ''' ** Vérification que l'on a bien trouvé une équivalence
                            If Not valDst Is Nothing Then
                                ''' ** Si l'equivalence est trouvée ; on compare les 2 valeurs ***
                                If val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectDest, Nothing).ToString <> valDst.ToString Then
                                    ''Création OU mise à jour d'un enregistrement dans la base cible
                                    If Not ofileLog Is Nothing Then
                                        ofileLog.WriteLine(PropInfo.Name & ";'" & val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectSource, Nothing).ToString.Replace(vbCr, " ") & "' (" & val_ClesourceValue & ");'" & val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectDest, Nothing).ToString.Replace(vbCr, " ") & "' (" & val_ClesourceValue_rev & ");'")
                                        NoError = False
                                    Else
                                        Return False
                                    End If
                                End If
                            ElseIf Not ofileLog Is Nothing Then
                                ' No equivalence in the destination table is logged as an index
                                ' not found, and it counts as a difference.
                                ofileLog.WriteLine(PropInfo.Name & ";" & val_ClesourceValue & ";Index introuvable (Valeur Actuelle : " & val_ClesourceValue_rev & ");'")
                                NoError = False
                            Else
                                Return False
                            End If
                            ''------------------- Propriétés simples avec Concordance ------------------
                            '' *** ----- Propriétés avec définition de concordance d'index -----  ****
Lb:
                        Catch
                        End Try

                    End If

                Next

                ''*** Je teste les lignes***
            Else
                ' Collections whose type name ends in "Fields" are matched field by field by name.
                ' All others are walked line by line with SetCurrentLine.
                If Not pTypeObjSBO.EndsWith("Fields") Then
                    ' The lines are matched only when both collections have the same count. A
                    ' mismatch writes one line and returns False even when a log is given, so no
                    ' line of this collection is compared.
                    If val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty("Count").GetValue(pObjectSource, Nothing) <> val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty("Count").GetValue(pObjectDest, Nothing) Then
                        If Not ofileLog Is Nothing Then
                            ofileLog.WriteLine(pTypeObjSBO & ";nombre d'éléments différents;nombre d'éléments différents")
                            NoError = False
                        End If
                        ' Returned after the count line has been written, so the caller still sees
                        ' False.
                        Return False
                    End If
                    'Parcours de toutes les lignes de DocumentLines

                    For CountLIneValueSrc = 1 To val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty("Count").GetValue(pObjectSource, Nothing)
                        ' A fresh array for each line, because css(0) is overwritten below with
                        ' the matched destination index.
                        css = New Object()
                        ReDim css(0)
                        ' The loop counts from 1 for the log text, while SetCurrentLine takes a
                        ' 0-based index.
                        css(0) = CountLIneValueSrc - 1 ''! 0 based


                        '' Lecture du pointeur que je copie sur le champs destination
                        ''' 
                        ''' --------------   Existe ou est-ce la dernière ligne --------------
                        val_TypeFields.GetInterface("I" & pTypeObjSBO).GetMethod("SetCurrentLine").Invoke(pObjectSource, css)

                        ''' --------------  --------------  --------------
                        If pTypeObjSBO.EndsWith("Items_Prices") AndAlso pConcordanceSrc("PriceList") IsNot Nothing AndAlso pConcordanceDst("PriceList") IsNot Nothing Then
                            '~~' récupération de l'équivalence de l'index source
                            ''' -- Dans le document courant, y a t il une differente entre source et dest ?
                            ''' 
                            ''~ récupération de la Hashtable pour ce champs dans
                            ''~ la source et déterminer l'index de la valeur courante
                            val_SourceHT = pConcordanceSrc("PriceList")
                            val_DestHT = pConcordanceDst("PriceList")
                            ' The raw property value is the key here, not its string form as in
                            ' the other concordance lookups. The source table keys for PriceList
                            ' must therefore have the same type as the property value, or the
                            ' lookup finds nothing.
                            val_ClesourceValue = val_SourceHT(val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty("PriceList").GetValue(pObjectSource, Nothing))
                            ' The destination table value is used as a 1-based line position,
                            ' hence the minus one. For example, a destination entry of 2 selects
                            ' destination line index 1. A key missing from either table makes the
                            ' index -1, and the line is reported as a price list not found.
                            css(0) = If(val_ClesourceValue Is Nothing, -1, val_DestHT(val_ClesourceValue) - 1)
                        Else
                            ''' --------------  --------------  --------------
                            ''' *************** Je verifie le contenu de toutes ces lignes avec la premiere que j'ai trouvée ***********
                            Index = checkAllLines(pObjectSource, pObjectDest, pTypeObjSBO, exclusions)
                            ''' -- Si aucune ligne n'a été matché ; je garde la ligne d'origine
                            If Index <> -1 And Index <> css(0) Then
                                css(0) = Index
                            End If
                        End If

                        ' A negative index means no destination line was chosen, and that source
                        ' line is reported instead of compared.
                        If css(0) >= 0 Then
                            '' Lecture du pointeur que je copie sur le champs destination
                            ''' 
                            ''' --------------   Existe ou est-ce la dernière ligne --------------
                            val_TypeFields.GetInterface("I" & pTypeObjSBO).GetMethod("SetCurrentLine").Invoke(pObjectDest, css)
                            '' *** Est ce un sous objet et donc une autre structure ?
                            For Each PropInfo In val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperties
                                If PropInfo.PropertyType.ToString.StartsWith("SAPbobsCOM") _
                                         AndAlso Not PropInfo.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") _
                                         AndAlso Not PropInfo.PropertyType.ToString.StartsWith("SAPbobsCOM.ItemTypeEnum") _
                                         AndAlso PropInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "OperationCode347Enum" _
                                         AndAlso PropInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "DiscountGroupBaseObjectEnum" _
                                         AndAlso PropInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "DiscountGroupRelationsEnum" _
                                         AndAlso PropInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "ShaamGroupEnum" _
                                         AndAlso PropInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "AssesseeTypeEnum" Then
                                    '' ** Sinon + distingue différent type de propriété
                                    Try
                                        ' An excluded sub-object is skipped without being read.
                                        If exclusions.Contains(PropInfo.Name) Then GoTo NextProperty

                                        'Création OU mise à jour d'un enregistrement dans la base de l'objet Document et ses lignes
                                        Dim oSrcObj, oDstObj As Object
                                        oSrcObj = val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectSource, Nothing)
                                        oDstObj = val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectDest, Nothing)
                                        If Not CompareSboObjectFromAnother(oSrcObj, oDstObj, PropInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length), exclusions, ofileLog, pConcordanceSrc, pConcordanceDst, pConcordanceDstReverse) Then
                                            If ofileLog Is Nothing Then Return False
                                            NoError = False
                                        End If
NextProperty:

                                    Catch
                                    End Try
                                ElseIf PropInfo.CanWrite AndAlso Not exclusions.Contains(PropInfo.Name) Then

                                    'Création OU mise à jour d'un enregistrement dans la base
                                    '' ********  Propriétés simples avec Concordance ******
                                    Try
                                        If pConcordanceSrc(PropInfo.Name) IsNot Nothing AndAlso pConcordanceDst(PropInfo.Name) IsNot Nothing AndAlso pConcordanceDstReverse(PropInfo.Name) IsNot Nothing Then GoTo CompareLineWithConcordance

                                        '' ---------- Propriétés simples sans Concordance ---------
                                        '' Dans le document courant, y a t il une differente entre source et dest ?
                                        If val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectDest, Nothing) <> val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectSource, Nothing) Then
                                            ''Création OU mise à jour d'un enregistrement dans la base cible
                                            If Not ofileLog Is Nothing Then
                                                ' Line numbers in the log are 1-based source line
                                                ' numbers, not the matched destination index.
                                                ofileLog.WriteLine(PropInfo.Name & " (Ligne " & CountLIneValueSrc.ToString & ");'" & val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectSource, Nothing).ToString.Replace(vbCr, " ") & "';'" & val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectDest, Nothing).ToString.Replace(vbCr, " ") & "'")
                                                NoError = False
                                            Else
                                                Return False
                                            End If
                                        End If
Lh:
                                        Continue For

                                        '' *** ---- Propriétés avec définition de concordance d'index ----- ***
CompareLineWithConcordance:
                                        '~~' récupération de l'équivalence de l'index source
                                        ''' -- Dans le document courant, y a t il une differente entre source et dest ?
                                        ''' 
                                        ''~ récupération de la Hashtable pour ce champs dans
                                        ''~ la source et déterminer l'index de la valeur courante
                                        val_SourceHT = pConcordanceSrc(PropInfo.Name)
                                        val_DestHT = pConcordanceDst(PropInfo.Name)
                                        val_DestHT_rev = pConcordanceDstReverse(PropInfo.Name)
                                        val_ClesourceValue = val_SourceHT(val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectSource, Nothing).ToString)
                                        val_ClesourceValue_rev = val_DestHT_rev(val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectDest, Nothing).ToString)
                                        ''? Quelle valeur a t on pour cette clé dans la destination
                                        valDst = If(val_ClesourceValue Is Nothing, Nothing, val_DestHT(val_ClesourceValue))

                                        ''' ** Vérification que l'on a bien trouvé une équivalence
                                        If Not valDst Is Nothing Then
                                            ''' ** Si l'equivalence est trouvée ; on compare les 2 valeurs ***
                                            If val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectDest, Nothing).ToString <> valDst Then
                                                ''Création OU mise à jour d'un enregistrement dans la base cible
                                                If Not ofileLog Is Nothing Then
                                                    ofileLog.WriteLine(PropInfo.Name & " (Ligne " & CountLIneValueSrc.ToString & ");'" & val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectSource, Nothing).ToString & "'(" & val_ClesourceValue & ");'" & val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty(PropInfo.Name).GetValue(pObjectDest, Nothing).ToString.Replace(vbCr, " ") & "'(" & val_ClesourceValue_rev & ")")
                                                    NoError = False
                                                Else
                                                    Return False
                                                End If
                                            End If
                                        ElseIf Not ofileLog Is Nothing Then
                                            ofileLog.WriteLine(PropInfo.Name & " (Ligne " & CountLIneValueSrc.ToString & ");" & val_ClesourceValue & ";Index introuvable (Valeur Actuelle : " & val_ClesourceValue_rev & ");'")
                                            NoError = False
                                        Else
                                            Return False
                                        End If
                                        ''------------------- Propriétés simples avec Concordance ------------------
                                        '' *** ----- Propriétés avec définition de concordance d'index -----  ****
Lo:
                                    Catch
                                    End Try
                                End If
                            Next
                        ElseIf Not ofileLog Is Nothing Then
                            ' val_ClesourceValue can still hold a value from an earlier property
                            ' or line, and Nothing is written as empty.
                            ofileLog.WriteLine(pTypeObjSBO & " (Ligne " & CountLIneValueSrc.ToString & ")" & ";" & If(val_ClesourceValue Is Nothing, "", val_ClesourceValue) + ";Liste de prix introuvable")
                            NoError = False
                        Else
                            Return False
                        End If
                        ''******************** Traitement pour chaque ligne ******************************
                    Next

                Else
                    'Création OU mise à jour d'un enregistrement dans la base de l'objet odoc et ses lignes
                    '' Pour le nombre de lignes dans le document source
                    For Index = 1 To val_TypeFields.GetInterface("I" & pTypeObjSBO).GetProperty("Count").GetValue(pObjectSource, Nothing)
                        css = New Object()
                        ReDim css(0)
                        '' Traitement de toutes les champs field dans cette ligne
                        css(0) = Index - 1
                        ' Every source field is looked up in the destination by name. Destination
                        ' fields missing from the source are never read.
                        oFieldSrc = val_TypeFields.GetInterface("I" & pTypeObjSBO).GetMethod("Item").Invoke(pObjectSource, css)
                        css = New Object()
                        ReDim css(0)
                        ' The destination field is looked up by the source field's name, so
                        ' the two collections may list their fields in different orders.
                        css(0) = oFieldSrc.Name
                        Try
                            oFieldDest = val_TypeFields.GetInterface("I" & pTypeObjSBO).GetMethod("Item").Invoke(pObjectDest, css)

                            If oFieldDest.Value <> oFieldSrc.Value Then
                                ' Exclusions are tested only after a value difference is
                                ' found, so an excluded field is still read from both sides.
                                If Not exclusions.Contains(oFieldSrc.Name) Then
                                    If Not ofileLog Is Nothing Then
                                        NoError = False
                                        ofileLog.WriteLine(oFieldSrc.Name & ";'" & oFieldSrc.Value.ToString.Replace(vbCr, " ") & "';'" & oFieldDest.Value.ToString.Replace(vbCr, " ") & "'")
                                    Else
                                        Return False
                                    End If
                                End If
                            End If
                        Catch
                            ' A field missing in the destination is logged here but leaves
                            ' NoError unchanged. Without a log it is passed over silently.
                            If Not ofileLog Is Nothing Then
                                ofileLog.WriteLine(oFieldSrc.Name & ";'" & oFieldSrc.Value.ToString.Replace(vbCr, " ") & "';Le Champ n'existe pas")
                            End If
                        End Try
                    Next 'Boucle emp

                End If
            End If
            ' True only when no difference was logged. Without a log any difference has already
            ' returned False.
            Return NoError
        Catch Ex As Exception
            ' Any exception that escapes the inner handlers ends the comparison as False, and sets
            ' the shared error fields.
            LastErrorNum = -1
            LastErrorString = "Une exception s'est produite lors de la vérification de l'objet " & pTypeObjSBO & " : " & Ex.Message
            If Not ofileLog Is Nothing Then
                ofileLog.WriteLine(pTypeObjSBO & ";;" & "Une exception s'est produite lors de la vérification de l'objet " & pTypeObjSBO & " : " & Ex.Message)
            End If
            Return False
        End Try

    End Function

End Class
