' Validates data slices held in an Access database through DAO and turns the outcome into
' CMessageInfo entries. Validate46 walks the slices listed by the GAXL_VALIDATION_TODO query. For
' each slice it fills rule operand values into VAL_FILC_DB, clears that slice's ValResult rows,
' records rows whose two value columns disagree, evaluates every rule of the slice's validation
' group as a formula tree, and copies the results into Val_Error and Val_State. Formel and
' GetOperand recurse over the rows of one ValRl rule, and Formel leaves its failing operation in
' the g_ fields for SaveError to write. ValRl is converted into VAL_FILC_DB only when that table
' is empty, and the per-slice steps depend on the order in which Validate46 calls them.
Imports System.Text
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports SAPConsAccess.MyGlobals
Imports SAPConsBase

Friend Class Validation_46
    ''' <summary>
    ''' Source of localized texts through R3Message, used for the success row, for the
    ''' missing-message fallback in SaveError and for the suffix of breakdown rows.
    ''' </summary>
    Private ReadOnly m_Parent As GAXL
    ''' <summary>
    ''' Every query, recordset and action statement in this class runs against this database.
    ''' </summary>
    Private ReadOnly m_DB As DAO.Database
    ''' <summary>
    ''' Operator of the last operation that Formel evaluated to False. Because inner operations
    ''' finish before outer ones, a False root overwrites any earlier value, so SaveError sees the
    ''' root operation of the failing rule.
    ''' </summary>
    Private g_Opert As String
    ''' <summary>
    ''' Left operand of that operation, already rounded by GetOperand: a Double, a Boolean or
    ''' Nothing.
    ''' </summary>
    Private g_Operand1 As Object
    ''' <summary>
    ''' Right operand of that operation. It is Nothing when NOT is evaluated without a second
    ''' operand.
    ''' </summary>
    Private g_Operand2 As Object
    ''' <summary>
    ''' Filled in Validate46 from the ZMT program text, with a fixed English text when that row is
    ''' missing.
    ''' </summary>
    Private g_MissText As String

    ''' <summary>
    ''' ErrorCode put on every exception that ValidGoOn rethrows. Validate46 checks it to decide how
    ''' the message is built.
    ''' </summary>
    Private Const ERR_VALIDATION As Int32 = 30000
    ''' <summary>
    ''' CheckBreakdown skips FILC_DB rows whose KzAr equals this value.
    ''' </summary>
    Private Const KZAR_EMPTY As String = "0000000000000"

    ''' <summary>
    ''' Both arguments are required. A null argument throws ArgumentNullException before any field
    ''' is set.
    ''' </summary>
    Public Sub New(ByVal aParent As GAXL, ByVal aDB As DAO.Database)

        If aParent Is Nothing Then
            Throw New ArgumentNullException("aParent", "Paramenter aParent is noghing.")
        End If
        If aDB Is Nothing Then
            Throw New ArgumentNullException("aDB", "Paramenter aDB is noghing.")
        End If

        m_Parent = aParent
        m_DB = aDB

    End Sub


#Region "Validation Fillcube"

    ''' <summary>
    ''' Doubles every occurrence of the quote character so the value can sit inside a SQL literal
    ''' delimited by that character. For example, ab"c becomes ab""c. Null or empty input is
    ''' returned unchanged, which concatenates into an empty literal. InitValResult and GetMessage
    ''' pass a single quote because their literals are delimited with '.
    ''' </summary>
    Private Shared Function SqlText(ByVal aValue As String, Optional ByVal aQuote As String = """") As String
        If String.IsNullOrEmpty(aValue) Then
            Return aValue
        End If
        Return aValue.Replace(aQuote, aQuote & aQuote)
    End Function

    ''' <summary>
    ''' Rebuilds VAL_FILC_DB from ValRl. Each ValRl row with a non-null Op3 gets one target row
    ''' carrying its ValRl and Seqnr, plus columns set from up to ten Param/Value pairs. A Kz flag
    ''' is set for each column that EvaluateValidations must use as a filter.
    ''' </summary>
    Private Sub ConvertValidations()
        Dim lValRl As DAO.Recordset = Nothing
        Dim lValFilcDb As DAO.Recordset = Nothing

        Try
            ' The table is emptied first so that a rebuild does not add a second copy of every
            ' row.
            m_DB.Execute("DELETE * FROM VAL_FILC_DB")

            lValRl = m_DB.OpenRecordset("ValRl")
            lValFilcDb = m_DB.OpenRecordset("VAL_FILC_DB")

            While Not lValRl.EOF
                ' The Op3 test compares the whole text, ignoring case. V_* is matched literally,
                ' not as a wildcard, so only rows whose Op3 is exactly that text (or Null) are
                ' skipped.
                If Not MyGlobals.IsDBNull(lValRl.Fields("Op3")) AndAlso String.Compare(MyGlobals.GetString(lValRl.Fields("Op3")), "V_*", StringComparison.InvariantCultureIgnoreCase) <> 0 Then
                    lValFilcDb.AddNew()
                    MyGlobals.SetString(lValFilcDb.Fields("ValRl"), MyGlobals.GetString(lValRl.Fields("ValRl")))
                    MyGlobals.SetString(lValFilcDb.Fields("Seqnr"), MyGlobals.GetString(lValRl.Fields("Seqnr")))

                    ' Param1..Param10 name the parameter type and Value1..Value10 hold its value.
                    ' Pairs with an empty type are ignored.
                    For lInd As Integer = 1 To 10
                        Dim lrletyp As String = MyGlobals.GetString(lValRl.Fields("Param" & lInd.ToString(Globalization.CultureInfo.InvariantCulture)))
                        Dim lrlefld As String = MyGlobals.GetString(lValRl.Fields("Value" & lInd.ToString(Globalization.CultureInfo.InvariantCulture)))

                        If Not String.IsNullOrEmpty(lrletyp) Then
                            ' Select Case True takes the first case whose comparison holds. If the
                            ' same column is named by two pairs, the later pair overwrites it;
                            ' PITEM and PSUMITEM both write item.
                            Select Case True
                                Case (String.Compare(lrletyp, "PBUNIT", StringComparison.InvariantCultureIgnoreCase) = 0)
                                    MyGlobals.SetString(lValFilcDb.Fields("Bunit"), lrlefld)
                                Case (String.Compare(lrletyp, "PBUPTR", StringComparison.InvariantCultureIgnoreCase) = 0)
                                    MyGlobals.SetString(lValFilcDb.Fields("Buptr"), lrlefld)
                                    ' Only the types that also set a Kz flag become filters in the
                                    ' delete query of EvaluateValidations. Bunit, Dimen, Itclg,
                                    ' Perid, Rvers and Ryear are stored without a flag.
                                    MyGlobals.SetBoolean(lValFilcDb.Fields("KzBuptr"), True)
                                Case (String.Compare(lrletyp, "PDIMEN", StringComparison.InvariantCultureIgnoreCase) = 0)
                                    MyGlobals.SetString(lValFilcDb.Fields("Dimen"), lrlefld)
                                Case (String.Compare(lrletyp, "PITCLG", StringComparison.InvariantCultureIgnoreCase) = 0)
                                    MyGlobals.SetString(lValFilcDb.Fields("Itclg"), lrlefld)
                                Case (String.Compare(lrletyp, "PITEM", StringComparison.InvariantCultureIgnoreCase) = 0)
                                    MyGlobals.SetString(lValFilcDb.Fields("item"), lrlefld)
                                Case (String.Compare(lrletyp, "PPERID", StringComparison.InvariantCultureIgnoreCase) = 0)
                                    MyGlobals.SetString(lValFilcDb.Fields("Perid"), lrlefld)
                                Case (String.Compare(lrletyp, "PRVERS", StringComparison.InvariantCultureIgnoreCase) = 0)
                                    MyGlobals.SetString(lValFilcDb.Fields("Rvers"), lrlefld)
                                Case (String.Compare(lrletyp, "PRYEAR", StringComparison.InvariantCultureIgnoreCase) = 0)
                                    MyGlobals.SetString(lValFilcDb.Fields("Ryear"), lrlefld)
                                Case (String.Compare(lrletyp, "PSITEM", StringComparison.InvariantCultureIgnoreCase) = 0)
                                    MyGlobals.SetString(lValFilcDb.Fields("Sitem"), lrlefld)
                                    MyGlobals.SetBoolean(lValFilcDb.Fields("KzSitem"), True)
                                Case (String.Compare(lrletyp, "PSITYP", StringComparison.InvariantCultureIgnoreCase) = 0)
                                    MyGlobals.SetString(lValFilcDb.Fields("Sityp"), lrlefld)
                                    MyGlobals.SetBoolean(lValFilcDb.Fields("KzSityp"), True)
                                Case (String.Compare(lrletyp, "PSUMITEM", StringComparison.InvariantCultureIgnoreCase) = 0)
                                    MyGlobals.SetString(lValFilcDb.Fields("item"), lrlefld)
                                    ' PSUMITEM writes the same item column as PITEM and also marks
                                    ' the row with KzSp.
                                    MyGlobals.SetBoolean(lValFilcDb.Fields("KzSp"), True)
                                Case (String.Compare(lrletyp, "PTCURR", StringComparison.InvariantCultureIgnoreCase) = 0)
                                    MyGlobals.SetString(lValFilcDb.Fields("Tcurr"), lrlefld)
                                    MyGlobals.SetBoolean(lValFilcDb.Fields("KzTcurr"), True)
                                Case (String.Compare(lrletyp, "PYRACQ", StringComparison.InvariantCultureIgnoreCase) = 0)
                                    MyGlobals.SetString(lValFilcDb.Fields("Yracq"), lrlefld)
                                    MyGlobals.SetBoolean(lValFilcDb.Fields("KzYracq"), True)
                                ' Any other type is looked up in tf040 by r3name. The accessname
                                ' found there names both the value column and its flag. For
                                ' example, a mapping to Addfld3 writes Addfld3 and sets KzAddfld3.
                                ' Without a mapping, or when the lookup fails, the pair is
                                ' dropped.
                                Case Else
                                    Dim lAdd As String = DLookup("accessname", "tf040", "r3name = """ & SqlText(lrletyp) & """")
                                    If Not String.IsNullOrEmpty(lAdd) Then
                                        MyGlobals.SetString(lValFilcDb.Fields(lAdd), lrlefld)
                                        MyGlobals.SetBoolean(lValFilcDb.Fields("Kz" & lAdd), True)
                                    End If
                            End Select
                        End If
                    Next
                    ' One Update per ValRl row, after all ten pairs have been applied to the new
                    ' record.
                    lValFilcDb.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
                End If
                lValRl.MoveNext()
            End While

        Catch ex As Exception
            ' The error is logged and rethrown. Finally still closes both recordsets.
            GAXL.m_Logger.Error("ConvertValidations", ex)
            Throw
        Finally
            If lValFilcDb IsNot Nothing Then lValFilcDb.Close()
            If lValRl IsNot Nothing Then lValRl.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row from SELECT aField FROM aTable [WHERE aWhere] as a
    ''' string. Callers must escape literal values inside aWhere with SqlText. An empty result, or a
    ''' COM error such as an unknown table or column, yields String.Empty. Other exception types
    ''' propagate to the caller.
    ''' </summary>
    Private Function DLookup(ByVal aField As String, ByVal aTable As String, Optional ByVal aWhere As String = "") As String
        Dim lResult As String
        Dim lTmpRS As DAO.Recordset = Nothing
        Try
            If String.IsNullOrEmpty(aWhere) Then
                lTmpRS = m_DB.OpenRecordset("SELECT " & aField & " FROM " & aTable)
            Else
                lTmpRS = m_DB.OpenRecordset("SELECT " & aField & " FROM " & aTable & " WHERE " & aWhere)
            End If
            If lTmpRS.EOF Then
                lResult = String.Empty
            Else
                ' A Null field yields DBNull, whose ToString is empty, so Null and a missing row
                ' look the same to callers.
                lResult = lTmpRS.Fields(0).Value.ToString()
            End If
        Catch ex As System.Runtime.InteropServices.COMException
            lResult = String.Empty
        Finally
            If lTmpRS IsNot Nothing Then
                lTmpRS.Close()
            End If
        End Try
        Return lResult
    End Function

    ''' <summary>
    ''' Returns the negation of a rule operator. SaveError stores it because the recorded operation
    ''' evaluated to False, so the negated form states what actually held. For example, a failed 3
    ''' &gt; 5 is reported as &lt;= with 3 and 5. Operators not listed here are prefixed with NOT.
    ''' </summary>
    Private Function SearchNegOp(ByVal aOP As String) As String
        Dim lResult As String
        If String.Compare(aOP, "=", StringComparison.InvariantCultureIgnoreCase) = 0 Then
            lResult = "<>"
        ElseIf String.Compare(aOP, "<>", StringComparison.InvariantCultureIgnoreCase) = 0 Then
            lResult = "="
        ElseIf String.Compare(aOP, ">", StringComparison.InvariantCultureIgnoreCase) = 0 Then
            lResult = "<="
        ElseIf String.Compare(aOP, ">=", StringComparison.InvariantCultureIgnoreCase) = 0 Then
            lResult = "<"
        ElseIf String.Compare(aOP, "<", StringComparison.InvariantCultureIgnoreCase) = 0 Then
            lResult = ">="
        ElseIf String.Compare(aOP, "<=", StringComparison.InvariantCultureIgnoreCase) = 0 Then
            lResult = ">"
        ElseIf String.Compare(aOP, "AND", StringComparison.InvariantCultureIgnoreCase) = 0 Then
            ' AND and OR map to the words NEITHER and NONE rather than to operators that Formel
            ' evaluates. They are only stored as text.
            lResult = "NEITHER"
        ElseIf String.Compare(aOP, "OR", StringComparison.InvariantCultureIgnoreCase) = 0 Then
            lResult = "NONE"
        ElseIf String.Compare(aOP, "->", StringComparison.InvariantCultureIgnoreCase) = 0 Then
            lResult = "NOT ->"
        ElseIf String.Compare(aOP, "NOT", StringComparison.InvariantCultureIgnoreCase) = 0 Then
            lResult = "IS"
        ElseIf String.Compare(aOP, "<->", StringComparison.InvariantCultureIgnoreCase) = 0 Then
            lResult = "NOT <->"
        Else
            lResult = "NOT " & aOP
        End If
        Return lResult
    End Function

    ''' <summary>
    ''' Writes the single informational row for a slice with no findings, under group SAP and rule
    ''' R999. Validate46 calls it after PutVal, so this row is not copied into Val_Error and is not
    ''' counted in Val_State.
    ''' </summary>
    Private Sub InsertSuccessMessage(ByVal aDimen As String, ByVal aRvers As String, ByVal aBunit As String, ByVal aRyear As String, ByVal aPerid As String, ByVal aHb As Int64)
        Dim lValResult As DAO.Recordset = Nothing
        Try
            lValResult = m_DB.OpenRecordset("ValResult", DAO.RecordsetTypeEnum.dbOpenTable)
            lValResult.AddNew()
            MyGlobals.SetString(lValResult.Fields("Dimen"), aDimen)
            MyGlobals.SetString(lValResult.Fields("Rvers"), aRvers)
            MyGlobals.SetString(lValResult.Fields("Bunit"), aBunit)
            MyGlobals.SetString(lValResult.Fields("Ryear"), aRyear)
            MyGlobals.SetString(lValResult.Fields("Perid"), aPerid)
            ' HB is stored one lower than the value passed in, like in every other writer of this
            ' class, so the slice keys match.
            MyGlobals.SetInt64(lValResult.Fields("HB"), aHb - 1)
            MyGlobals.SetString(lValResult.Fields("ValGr"), "SAP")
            MyGlobals.SetString(lValResult.Fields("ValRl"), "R999")
            MyGlobals.SetString(lValResult.Fields("MessType"), "I")
            MyGlobals.SetString(lValResult.Fields("txt"), m_Parent.R3Message("ZMI", Nothing))
            lValResult.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
        Finally
            If lValResult IsNot Nothing Then lValResult.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the Val_Error rows of one unit, period, version and HB with the current ValResult
    ''' rows, numbered from 1. It stores the error and warning counts with a timestamp in Val_State. It
    ''' must run after all ValResult rows for the key have been written.
    ''' </summary>
    Private Sub PutVal(ByVal aDim As String, ByVal aRvers As String, ByVal aBunit As String, ByVal aRyear As String, ByVal aPeriod As String, ByVal aHB As Long)
        Dim lSP As String
        Dim lValError As DAO.Recordset = Nothing
        Dim lErrMessage As DAO.Recordset = Nothing
        Dim lValState As DAO.Recordset = Nothing
        Dim lNow As Date
        Try
            ' The slice's old Val_Error rows are removed first, so a re-run replaces rather than
            ' appends.
            lSP = "DELETE * FROM Val_Error " & _
            "WHERE (((Val_Error.Dimen) = """ & SqlText(aDim) & """) AND " & _
            "((Val_Error.Rvers) = """ & SqlText(aRvers) & """) AND " & _
            "((Val_Error.Bunit) = """ & SqlText(aBunit) & """) AND " & _
            "((Val_Error.Ryear) = """ & SqlText(aRyear) & """) AND " & _
            "((Val_Error.Perid) = """ & SqlText(aPeriod) & """) AND " & _
            "((Val_Error.HB) = " & (aHB - 1).ToString(Globalization.CultureInfo.InvariantCulture) & "))"
            m_DB.Execute(lSP)

            lValError = m_DB.OpenRecordset("Val_Error", DAO.RecordsetTypeEnum.dbOpenTable)

            ' Reads the ValResult rows that CheckBreakdown and SaveError wrote for this key.
            ' DISTINCTROW drops fully duplicated source rows.
            lSP = "SELECT DISTINCTROW MessType, Txt, ValGr, ValRl, Perid FROM ValResult " & _
            "WHERE (Perid = """ & SqlText(aPeriod) & """) AND " & _
            "(Dimen = """ & SqlText(aDim) & """) AND " & _
            "(Rvers = """ & SqlText(aRvers) & """) AND " & _
            "(Bunit = """ & SqlText(aBunit) & """) AND " & _
            "(Ryear = """ & SqlText(aRyear) & """) AND " & _
            "(HB = " & (aHB - 1).ToString(Globalization.CultureInfo.InvariantCulture) & ")"
            lErrMessage = m_DB.OpenRecordset(lSP)

            Dim lSeq As Integer
            Dim lError As Integer
            Dim lWarning As Integer
            ' When there are no rows, the loop is skipped and both counters stay 0, so Val_State
            ' still records zero errors and zero warnings.
            If lErrMessage.RecordCount > 0 Then
                lErrMessage.MoveFirst()
                lSeq = 1
            End If
            While Not lErrMessage.EOF
                ' Only E counts as an error and W as a warning. Rows with other types, such as the
                ' @ that SaveError uses for rules without a configured message, are copied but not
                ' counted.
                Select Case MyGlobals.GetString(lErrMessage.Fields("MessType"))
                    Case "E"
                        lError += 1
                    Case "W"
                        lWarning += 1
                End Select

                lValError.AddNew()
                MyGlobals.SetString(lValError.Fields("Dimen"), aDim)
                MyGlobals.SetString(lValError.Fields("Rvers"), aRvers)
                MyGlobals.SetString(lValError.Fields("Bunit"), aBunit)
                MyGlobals.SetString(lValError.Fields("Ryear"), aRyear)
                MyGlobals.SetString(lValError.Fields("Perid"), aPeriod)
                MyGlobals.SetInt64(lValError.Fields("HB"), aHB - 1)
                ' Seqnr restarts at 1 for each key and increases by one per copied row, stored as
                ' text.
                MyGlobals.SetString(lValError.Fields("Seqnr"), lSeq.ToString(Globalization.CultureInfo.InvariantCulture))
                MyGlobals.SetString(lValError.Fields("ValGr"), MyGlobals.GetString(lErrMessage.Fields("ValGr")))
                MyGlobals.SetString(lValError.Fields("ValRl"), MyGlobals.GetString(lErrMessage.Fields("ValRl")))
                MyGlobals.SetString(lValError.Fields("MessType"), MyGlobals.GetString(lErrMessage.Fields("MessType")))
                MyGlobals.SetString(lValError.Fields("txt"), MyGlobals.GetString(lErrMessage.Fields("txt")))
                lValError.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
                lSeq += 1
                lErrMessage.MoveNext()
            End While

            lSP = "SELECT DISTINCTROW Dimen, Rvers, Bunit, Ryear, Perid, HB, Date, Time, NumError, NumWarning " & _
            "FROM Val_State " & _
            "WHERE (Dimen = """ & SqlText(aDim) & """) AND " & _
            "(Rvers = """ & SqlText(aRvers) & """) AND " & _
            "(Bunit = """ & SqlText(aBunit) & """) AND " & _
            "(Ryear = """ & SqlText(aRyear) & """) AND " & _
            "(Perid = """ & SqlText(aPeriod) & """) AND " & _
            "(HB = " & (aHB - 1).ToString(Globalization.CultureInfo.InvariantCulture) & ")"
            ' Val_State keeps one row per key. The row is inserted on the first run and edited
            ' afterwards, with the same timestamp and counts written either way.
            lValState = m_DB.OpenRecordset(lSP)
            ' A single Date.Now feeds both the date and the time text, so the two always belong to
            ' the same moment.
            lNow = Date.Now
            If lValState.RecordCount = 0 Then
                lValState.AddNew()
                MyGlobals.SetString(lValState.Fields("Dimen"), aDim)
                MyGlobals.SetString(lValState.Fields("Rvers"), aRvers)
                MyGlobals.SetString(lValState.Fields("Bunit"), aBunit)
                MyGlobals.SetString(lValState.Fields("Ryear"), aRyear)
                MyGlobals.SetString(lValState.Fields("Perid"), aPeriod)
                MyGlobals.SetInt32(lValState.Fields("HB"), CInt(aHB) - 1)
                ' Date and time are stored as text in day.month.year form and on a 24-hour clock.
                MyGlobals.SetString(lValState.Fields("Date"), String.Format("{0:dd.MM.yyyy}", lNow))
                MyGlobals.SetString(lValState.Fields("Time"), String.Format("{0:HH:mm:ss}", lNow))
                MyGlobals.SetDouble(lValState.Fields("NumError"), lError)
                MyGlobals.SetDouble(lValState.Fields("NumWarning"), lWarning)
                lValState.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
            Else
                lValState.Edit()
                MyGlobals.SetString(lValState.Fields("Date"), String.Format("{0:dd.MM.yyyy}", lNow))
                MyGlobals.SetString(lValState.Fields("Time"), String.Format("{0:HH:mm:ss}", lNow))
                MyGlobals.SetDouble(lValState.Fields("NumError"), lError)
                MyGlobals.SetDouble(lValState.Fields("NumWarning"), lWarning)
                lValState.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
            End If
        Finally
            If lValError IsNot Nothing Then lValError.Close()
            If lErrMessage IsNot Nothing Then lErrMessage.Close()
            If lValState IsNot Nothing Then lValState.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Resolves one operand of a rule. aOP is a Seqnr inside the same rule's recordset, and
    ''' FindFirst moves that recordset to the operand's row. Formel reads all of its own fields
    ''' before calling here, so the move does not disturb the caller. An empty reference or a Seqnr
    ''' that is not found yields Nothing.
    ''' </summary>
    Private Function GetOperand(ByVal aFormelRS As DAO.Recordset, ByVal aOP As String) As Object
        Dim lResult As Object = Nothing
        Dim lValue As Double

        If String.IsNullOrEmpty(aOP) Then
            Return lResult
        End If

        aFormelRS.FindFirst("seqnr = """ & SqlText(aOP) & """")

        If aFormelRS.NoMatch Then
            Return lResult
        End If

        ' A row with an operator is a sub-formula and is evaluated recursively. Booleans and
        ' Nothing pass through unchanged; only Doubles are rounded.
        If Not MyGlobals.IsDBNull(aFormelRS.Fields("Opert")) Then
            lResult = Formel(aFormelRS)
            If TypeOf lResult Is Double Then
                lValue = CDbl(lResult)
                ' Rounds to four decimals with Int, which floors. For example, 1.23456 gives
                ' Int(12346.1)/10000 = 1.2346, and -1.23455 gives Int(-12345)/10000 = -1.2345, so
                ' exact halves round upward.
                lResult = Int(0.5 + 10000 * lValue) / 10000
            End If
        Else
            ' A row without an operator is a leaf. Its value is the HW that EvaluateValidations
            ' computed in VAL_FILC_DB for the same ValRl and Seqnr. A missing row or a value that
            ' does not parse counts as 0.
            If Not Double.TryParse(DLookup("HW", "VAL_FILC_DB", "ValRl = """ & SqlText(MyGlobals.GetString(aFormelRS.Fields("ValRl"))) & _
            """ AND Seqnr = """ & SqlText(aOP) & """"), lValue) Then lValue = 0
            lResult = Int(0.5 + 10000 * lValue) / 10000
        End If

        Return lResult
    End Function

    ''' <summary>
    ''' Evaluates the operation stored in the current row of aFormelRS, fetching both operands
    ''' through GetOperand, which may recurse back here. The result is a Boolean for comparisons and
    ''' logic, a Double for arithmetic, or Nothing when the operands do not fit the operator.
    ''' </summary>
    Private Function Formel(ByVal aFormelRS As DAO.Recordset) As Object
        Dim lOperator As String
        Dim lOperand1 As Object
        Dim lOperand2 As Object
        Dim lOp1 As String
        Dim lOp2 As String
        Dim lResultContainer As Object = Nothing

        lOperator = MyGlobals.GetString(aFormelRS.Fields("Opert"))
        lOp1 = MyGlobals.GetString(aFormelRS.Fields("Op1"))
        lOp2 = MyGlobals.GetString(aFormelRS.Fields("Op2"))

        lOperand1 = GetOperand(aFormelRS, lOp1)
        lOperand2 = GetOperand(aFormelRS, lOp2)

        ' Evaluation continues only when both operands are Double, both are Boolean, or the
        ' operator is NOT with a Boolean first operand and no second one. Any other mix, including
        ' a Nothing from a deeper level, returns Nothing, which ValidGoOn does not treat as a
        ' failure.
        If Not TypeOf lOperand1 Is Double OrElse Not TypeOf lOperand2 Is Double Then
            If Not TypeOf lOperand1 Is Boolean OrElse Not TypeOf lOperand2 Is Boolean Then
                If Not (String.Compare(lOperator, "NOT", StringComparison.InvariantCultureIgnoreCase) = 0 AndAlso _
                        TypeOf lOperand1 Is Boolean AndAlso lOperand2 Is Nothing) Then
                    Return Nothing
                End If
            End If
        End If

        ' From here on operators are matched case-sensitively, whereas the NOT test above ignores
        ' case. An operator text that matches none of the branches reaches the exception at the
        ' end.
        If String.Compare(lOperator, "=", StringComparison.InvariantCulture) = 0 Then
            ' Each branch checks only the first operand's type. The guard above already ensured
            ' that the second operand has the same type, so comparing two Booleans with = returns
            ' Nothing here.
            If Not TypeOf lOperand1 Is Double Then
                Return Nothing
            Else
                lResultContainer = CDbl(lOperand1) = CDbl(lOperand2)
            End If
        ElseIf String.Compare(lOperator, "<>", StringComparison.InvariantCulture) = 0 Then
            If Not TypeOf lOperand1 Is Double Then
                Return Nothing
            Else
                lResultContainer = CDbl(lOperand1) <> CDbl(lOperand2)
            End If
        ElseIf String.Compare(lOperator, ">", StringComparison.InvariantCulture) = 0 Then
            If Not TypeOf lOperand1 Is Double Then
                Return Nothing
            Else
                lResultContainer = CDbl(lOperand1) > CDbl(lOperand2)
            End If
        ElseIf String.Compare(lOperator, ">=", StringComparison.InvariantCulture) = 0 Then
            If Not TypeOf lOperand1 Is Double Then
                Return Nothing
            Else
                lResultContainer = CDbl(lOperand1) >= CDbl(lOperand2)
            End If
        ElseIf String.Compare(lOperator, "<", StringComparison.InvariantCulture) = 0 Then
            If Not TypeOf lOperand1 Is Double Then
                Return Nothing
            Else
                lResultContainer = CDbl(lOperand1) < CDbl(lOperand2)
            End If
        ElseIf String.Compare(lOperator, "<=", StringComparison.InvariantCulture) = 0 Then
            If Not TypeOf lOperand1 Is Double Then
                Return Nothing
            Else
                lResultContainer = CDbl(lOperand1) <= CDbl(lOperand2)
            End If
        ElseIf String.Compare(lOperator, "AND", StringComparison.InvariantCulture) = 0 Then
            If Not TypeOf lOperand1 Is Boolean Then
                Return Nothing
            Else
                lResultContainer = CBool(lOperand1) AndAlso CBool(lOperand2)
            End If
        ElseIf String.Compare(lOperator, "OR", StringComparison.InvariantCulture) = 0 Then
            If Not TypeOf lOperand1 Is Boolean Then
                Return Nothing
            Else
                lResultContainer = CBool(lOperand1) OrElse CBool(lOperand2)
            End If
        ElseIf String.Compare(lOperator, "NOT", StringComparison.InvariantCulture) = 0 Then
            If Not TypeOf lOperand1 Is Boolean Then
                Return Nothing
            Else
                lResultContainer = Not CBool(lOperand1)
            End If
        ElseIf String.Compare(lOperator, "+", StringComparison.InvariantCulture) = 0 Then
            If Not TypeOf lOperand1 Is Double Then
                Return Nothing
            Else
                lResultContainer = CDbl(lOperand1) + CDbl(lOperand2)
            End If
        ElseIf String.Compare(lOperator, "-", StringComparison.InvariantCulture) = 0 Then
            If Not TypeOf lOperand1 Is Double Then
                Return Nothing
            Else
                lResultContainer = CDbl(lOperand1) - CDbl(lOperand2)
            End If
        ElseIf String.Compare(lOperator, "/", StringComparison.InvariantCulture) = 0 Then
            If Not TypeOf lOperand1 Is Double Then
                Return Nothing
            Else
                ' Dividing by zero yields Nothing instead of an infinite value, so any comparison
                ' that uses this result also becomes Nothing.
                If CDbl(lOperand2) = 0.0 Then
                    lResultContainer = Nothing
                Else
                    lResultContainer = CDbl(lOperand1) / CDbl(lOperand2)
                End If
            End If
        ElseIf String.Compare(lOperator, "*", StringComparison.InvariantCulture) = 0 Then
            If Not TypeOf lOperand1 Is Double Then
                Return Nothing
            Else
                lResultContainer = CDbl(lOperand1) * CDbl(lOperand2)
            End If
        ElseIf String.Compare(lOperator, "->", StringComparison.InvariantCulture) = 0 Then
            If Not TypeOf lOperand1 Is Boolean Then
                Return Nothing
            Else
                ' Implication: the result is False only when the first operand is True and the
                ' second is False.
                lResultContainer = (Not CBool(lOperand1)) OrElse (CBool(lOperand1) AndAlso CBool(lOperand2))
            End If
        ElseIf String.Compare(lOperator, "<->", StringComparison.InvariantCulture) = 0 Then
            If Not TypeOf lOperand1 Is Boolean Then
                Return Nothing
            Else
                ' Equivalence: the result is True when both Booleans agree.
                lResultContainer = (CBool(lOperand1) AndAlso CBool(lOperand2)) OrElse (Not CBool(lOperand1) AndAlso Not CBool(lOperand2))
            End If
        Else
            ' ValidGoOn turns this exception into validation message 0350 for the slice.
            Throw New ArgumentOutOfRangeException("lOperator", lOperator, "Parametr lOperator has unexpected value.")
        End If

        ' Only a False result is recorded. For example, 1.5 > 2 stores >, 1.5 and 2. A True or
        ' Nothing result leaves the previous values in place.
        If TypeOf lResultContainer Is Boolean AndAlso Not CBool(lResultContainer) Then
            g_Opert = lOperator
            g_Operand1 = lOperand1
            g_Operand2 = lOperand2
        End If

        Return lResultContainer
    End Function

    ''' <summary>
    ''' Computes the HW value of every VAL_FILC_DB operand for one slice. The filled copy table is
    ''' reduced to the rows that match each operand's flagged columns, summed per ValRl and Seqnr,
    ''' and the sign is flipped for items marked with a minus sign. aHB1 chooses between the two
    ''' sets of saved queries.
    ''' </summary>
    Private Sub EvaluateValidations(ByVal aDim As String, ByVal aItclg As String, ByVal aRvers As String, ByVal aBunit As String, ByVal aRyear As String, ByVal aPeriod As String, ByVal aHB1 As Boolean)
        Dim lCommand As String
        Dim lQuery As DAO.QueryDef = Nothing
        Dim lFillSum As DAO.Recordset = Nothing
        Dim lPool As DAO.Recordset = Nothing

        ' The copy table is emptied before the Try block, so whatever the action queries add
        ' starts from an empty table.
        m_DB.Execute("Delete * from VAL_FILC_DB_COPY")

        Try
            ' The saved action queries run with the slice's six parameters. Whatever they place in
            ' VAL_FILC_DB_COPY is what the following statements filter and sum.
            If aHB1 Then
                lQuery = m_DB.QueryDefs("Val_XL_Eval_Item")
            Else
                lQuery = m_DB.QueryDefs("Val_XL_Eval_Item_hb2")
            End If
            lQuery.Parameters("PDIMEN").Value = aDim
            lQuery.Parameters("PITCLG").Value = aItclg
            lQuery.Parameters("PRVERS").Value = aRvers
            lQuery.Parameters("PBUNIT").Value = aBunit
            lQuery.Parameters("PRYEAR").Value = aRyear
            lQuery.Parameters("PPERID").Value = aPeriod

            lQuery.Execute(DAO.RecordsetOptionEnum.dbFailOnError)
            lQuery.Close()
            If aHB1 Then
                lQuery = m_DB.QueryDefs("Val_XL_Eval_SumItem")
            Else
                lQuery = m_DB.QueryDefs("Val_XL_Eval_SumItem_HB2")
            End If
            lQuery.Parameters("PDIMEN").Value = aDim
            lQuery.Parameters("PITCLG").Value = aItclg
            lQuery.Parameters("PRVERS").Value = aRvers
            lQuery.Parameters("PBUNIT").Value = aBunit
            lQuery.Parameters("PRYEAR").Value = aRyear
            lQuery.Parameters("PPERID").Value = aPeriod

            lQuery.Execute(DAO.RecordsetOptionEnum.dbFailOnError)
            lQuery.Close()

            ' Removes each copy row that differs from its operand definition in any column whose
            ' Kz flag is set. For example, an operand with KzTcurr True keeps only copy rows with
            ' the same Tcurr. Unflagged columns do not filter. A Null in either column makes <>
            ' yield Null, so such rows are kept.
            lCommand = "DELETE VAL_FILC_DB_COPY.* " & _
              "FROM VAL_FILC_DB_COPY INNER JOIN VAL_FILC_DB ON (VAL_FILC_DB.Seqnr = VAL_FILC_DB_COPY.Seqnr) AND " & _
              "(VAL_FILC_DB.ValRl = VAL_FILC_DB_COPY.ValRl) " & _
              "WHERE (((VAL_FILC_DB_COPY.Buptr)<>[val_filc_db].[buptr]) AND ((VAL_FILC_DB.KzBuptr)=True)) OR " & _
              "(((VAL_FILC_DB_COPY.Tcurr)<>[val_filc_db].[tcurr]) AND ((VAL_FILC_DB.KzTcurr)=True)) OR " & _
              "(((VAL_FILC_DB_COPY.Yracq)<>[val_filc_Db].[yracq]) AND ((VAL_FILC_DB.KzYracq)=True)) OR " & _
              "(((VAL_FILC_DB_COPY.Sityp)<>[val_filc_db].[sityp]) AND ((VAL_FILC_DB.KzSityp)=True)) OR " & _
              "(((VAL_FILC_DB_COPY.ADDFLD1)<>[val_filc_db].[addfld1]) AND ((VAL_FILC_DB.KzAddfld1)=True)) OR " & _
              "(((VAL_FILC_DB_COPY.ADDFLD2)<>[val_filc_db].[addfld2]) AND ((VAL_FILC_DB.KzAddfld2)=True)) OR " & _
              "(((VAL_FILC_DB_COPY.ADDFLD3)<>[val_filc_db].[addfld3]) AND ((VAL_FILC_DB.KzAddfld3)=True)) OR " & _
              "(((VAL_FILC_DB_COPY.ADDFLD4)<>[val_filc_db].[addfld4]) AND ((VAL_FILC_DB.KzAddfld4)=True)) OR " & _
              "(((VAL_FILC_DB_COPY.ADDFLD5)<>[val_filc_db].[addfld5]) AND ((VAL_FILC_DB.KzAddfld5)=True)) OR " & _
              "(((VAL_FILC_DB_COPY.AddFld6)<>[val_filc_db].[addfld6]) AND ((VAL_FILC_DB.KzAddfld6)=True)) OR " & _
              "(((VAL_FILC_DB_COPY.AddFld7)<>[val_filc_db].[addfld7]) AND ((VAL_FILC_DB.KzAddfld7)=True)) OR " & _
              "(((VAL_FILC_DB_COPY.AddFld8)<>[val_filc_db].[addfld8]) AND ((VAL_FILC_DB.KzAddfld8)=True)) OR " & _
              "(((VAL_FILC_DB_COPY.Sitem)<>[val_filc_db].[sitem]) AND ((VAL_FILC_DB.KzSitem)=True));"
            m_DB.Execute(lCommand)

            ' All operands are reset first, so an operand with no matching copy rows ends with HW
            ' 0 and sign False instead of keeping an older slice's value.
            lCommand = "UPDATE val_filc_db SET HW=0, sign=false"
            m_DB.Execute(lCommand)

            ' Sets sign to True where the item, within this item catalog, carries a minus sign.
            ' Operands whose item is not found keep False.
            lCommand = "UPDATE val_filc_db INNER JOIN item on val_filc_db.item = item.item " & _
              "Set val_filc_db.sign = (item.sign = ""-"") WHERE item.itclg = """ & SqlText(aItclg) & """;"
            m_DB.Execute(lCommand)


            ' Sums the remaining copy rows per operand. Operands without rows produce no group and
            ' keep the 0 set above.
            lCommand = "SELECT Sum(VAL_FILC_DB_COPY.HW) AS HW, VAL_FILC_DB.ValRl, VAL_FILC_DB.Seqnr " & _
              "FROM VAL_FILC_DB INNER JOIN VAL_FILC_DB_COPY ON (VAL_FILC_DB.Seqnr = VAL_FILC_DB_COPY.Seqnr) AND " & _
              "(VAL_FILC_DB.ValRl = VAL_FILC_DB_COPY.ValRl) " & _
              "GROUP BY VAL_FILC_DB.ValRl, VAL_FILC_DB.Seqnr;"
            lFillSum = m_DB.OpenRecordset(lCommand)

            ' Seek needs a table-type recordset and an index. PrimaryKey is expected to cover
            ' ValRl and Seqnr in that order, matching the two Seek values.
            lPool = m_DB.OpenRecordset("VAL_FILC_DB", DAO.RecordsetTypeEnum.dbOpenTable)
            lPool.Index = "PrimaryKey"

            While Not lFillSum.EOF
                lPool.Seek("=", MyGlobals.GetString(lFillSum.Fields("ValRl")), MyGlobals.GetString(lFillSum.Fields("Seqnr")))
                If Not lPool.NoMatch Then
                    lPool.Edit()
                    ' For example, a sum of 150 is stored as -150 when the operand's sign is True.
                    If MyGlobals.GetBoolean(lPool.Fields("SIGN")) Then
                        MyGlobals.SetDouble(lPool.Fields("HW"), -MyGlobals.GetDouble(lFillSum.Fields("HW")))
                    Else
                        MyGlobals.SetDouble(lPool.Fields("HW"), MyGlobals.GetDouble(lFillSum.Fields("HW")))
                    End If
                    lPool.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
                End If
                lFillSum.MoveNext()
            End While

        Finally
            If lQuery IsNot Nothing Then lQuery.Close()
            If lFillSum IsNot Nothing Then lFillSum.Close()
            If lPool IsNot Nothing Then lPool.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Writes one ValResult row for a rule that evaluated to False. The row carries the negated
    ''' operator and the operands that Formel left in the g_ fields, so it must be called right
    ''' after that evaluation. The message type and ID come from ValRl_Mess. The text comes from
    ''' ValMess in the system language, then in E, then in any language, and finally falls back to
    ''' the parent's ZNT text.
    ''' </summary>
    Private Sub SaveError(ByVal aValGrp As String, ByVal aValRl As String, ByVal aBunit As String, ByVal aDim As String, ByVal aRvers As String, ByVal aRyear As String, ByVal aPeriod As String, ByVal aHB As Int64)
        Dim lValResult As DAO.Recordset = Nothing
        Dim lMessType As String
        Dim lMessID As String
        Dim lMessTxt As String

        lMessType = DLookup("MessType", "ValRl_Mess", "ValRl = """ & SqlText(aValRl) & """")
        ' A rule without a ValRl_Mess entry is stored with type @ and the ZNT text. PutVal does
        ' not count it as an error or a warning.
        If String.IsNullOrEmpty(lMessType) Then
            lMessType = "@"
            lMessID = "9999"
            lMessTxt = m_Parent.R3Message("ZNT", Nothing)
        Else
            lMessID = DLookup("Mess", "ValRl_Mess", "ValRl = """ & SqlText(aValRl) & """")
            ' The system language is read from the first row of the system table, because no
            ' condition is passed.
            lMessTxt = DLookup("txt", "ValMess", "Mess=""" & SqlText(lMessID) & """ and langu = """ & SqlText(DLookup("langu", "system", "")) & """")
            If String.IsNullOrEmpty(lMessTxt) Then
                lMessTxt = DLookup("txt", "ValMess", "Mess=""" & SqlText(lMessID) & """ and langu = ""E""")
                If String.IsNullOrEmpty(lMessTxt) Then
                    lMessTxt = DLookup("txt", "ValMess", "Mess=""" & SqlText(lMessID) & """")
                    If String.IsNullOrEmpty(lMessTxt) Then
                        lMessTxt = m_Parent.R3Message("ZNT", Nothing)
                    End If
                End If
            End If
        End If
        Try
            lValResult = m_DB.OpenRecordset("ValResult")
            lValResult.AddNew()
            MyGlobals.SetString(lValResult.Fields("Bunit"), aBunit)
            MyGlobals.SetString(lValResult.Fields("Dimen"), aDim)
            MyGlobals.SetString(lValResult.Fields("Rvers"), aRvers)
            MyGlobals.SetString(lValResult.Fields("Ryear"), aRyear)
            MyGlobals.SetString(lValResult.Fields("Perid"), aPeriod)
            MyGlobals.SetInt64(lValResult.Fields("HB"), aHB - 1)
            MyGlobals.SetString(lValResult.Fields("ValGr"), aValGrp)
            MyGlobals.SetString(lValResult.Fields("ValRl"), aValRl)
            ' The stored operator is the negation of the recorded one, so that it describes what
            ' actually held.
            MyGlobals.SetString(lValResult.Fields("Opert"), SearchNegOp(g_Opert))
            If g_Operand1 Is Nothing Then
                MyGlobals.SetString(lValResult.Fields("Reslt1"), String.Empty)
            ElseIf TypeOf g_Operand1 Is Double Then
                ' Doubles are written with the invariant culture, for example 1234.5, so stored
                ' numbers do not depend on regional settings. Booleans are written as True or
                ' False.
                MyGlobals.SetString(lValResult.Fields("Reslt1"), CDbl(g_Operand1).ToString(Globalization.CultureInfo.InvariantCulture))
            Else
                MyGlobals.SetString(lValResult.Fields("Reslt1"), g_Operand1.ToString())
            End If
            If g_Operand2 Is Nothing Then
                MyGlobals.SetString(lValResult.Fields("Reslt2"), String.Empty)
            ElseIf TypeOf g_Operand2 Is Double Then
                MyGlobals.SetString(lValResult.Fields("Reslt2"), CDbl(g_Operand2).ToString(Globalization.CultureInfo.InvariantCulture))
            Else
                MyGlobals.SetString(lValResult.Fields("Reslt2"), g_Operand2.ToString())
            End If
            MyGlobals.SetString(lValResult.Fields("MessType"), lMessType)
            MyGlobals.SetString(lValResult.Fields("txt"), lMessTxt)
            lValResult.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
        Finally
            If lValResult IsNot Nothing Then lValResult.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the rules of the validation group found for this unit and period. It returns True when
    ''' there is nothing to check (no group, or a group without rules) or when at least one rule
    ''' evaluated to False. Any exception is rethrown as validation error 0350 with its text, which
    ''' Validate46 reports for the unit instead of writing the success row.
    ''' </summary>
    Private Function ValidGoOn(ByVal aDim As String, ByVal aRvers As String, ByVal aBunit As String, ByVal aRyear As String, ByVal aPeriod As String, ByVal aHB As Int64) As Boolean
        Dim lCmd As String
        Dim lQuery As DAO.QueryDef = Nothing
        Dim lVg As DAO.Recordset = Nothing
        Dim lVgrl As DAO.Recordset = Nothing
        Dim lRl As DAO.Recordset = Nothing

        Dim lFound As Boolean = False
        Dim lValGroup As String = String.Empty
        Dim lFormel As Object

        Try

            'Get Group just in this case just for the validation period and no total
            lQuery = m_DB.QueryDefs("VAL_Grp_Perid")
            ' The group query takes no year parameter. Only the Valg of its first row is used,
            ' with surrounding spaces trimmed.
            lQuery.Parameters("PDimen").Value = aDim
            lQuery.Parameters("PRvers").Value = aRvers
            lQuery.Parameters("PBunit").Value = aBunit
            lQuery.Parameters("PPerid").Value = aPeriod
            lVg = lQuery.OpenRecordset()
            If lVg.RecordCount > 0 Then
                lValGroup = MyGlobals.GetString(lVg.Fields("Valg")).Trim()
            End If


            If String.IsNullOrEmpty(lValGroup) Then
                lFound = True
            Else
                ' Lists each rule of the group once, in ValRl order, and only if ValRl has rows
                ' for it.
                lCmd = "SELECT DISTINCTROW ValRl.ValRl " & _
                "FROM ValGrp_Rl INNER JOIN ValRl ON ValGrp_Rl.ValRl = ValRl.ValRl " & _
                "WHERE ValGrp_Rl.ValGr = """ & SqlText(lValGroup) & """ " & _
                "GROUP by ValRl.ValRl ORDER BY ValRl.ValRl"
                lVgrl = m_DB.OpenRecordset(lCmd)

                If lVgrl.EOF Then
                    lFound = True
                Else
                    lVgrl.MoveFirst()
                    While Not lVgrl.EOF
                        ' The rule's rows are sorted by seqnr as text, so after MoveFirst the row
                        ' that sorts first is evaluated as the formula root. For example, 10 sorts
                        ' before 2.
                        lCmd = "SELECT * FROM ValRl WHERE valrl = """ & SqlText(MyGlobals.GetString(lVgrl.Fields("ValRl"))) & """ ORDER BY seqnr"
                        lRl = m_DB.OpenRecordset(lCmd)
                        Try
                            ' Each rule runs in its own transaction, so the ValResult row written
                            ' by SaveError is committed or rolled back together with that rule.
                            ' After a rollback the error is rethrown and ends the group.
                            CSingleton.Instance.DBEngine.BeginTrans()
                            lRl.MoveFirst()

                            lFormel = Formel(lRl)

                            ' Only a Boolean False counts as a failed rule. True and Nothing, the
                            ' latter from type mismatches, missing operands or division by zero,
                            ' record nothing.
                            If TypeOf lFormel Is Boolean AndAlso Not CBool(lFormel) Then
                                SaveError(lValGroup, MyGlobals.GetString(lVgrl.Fields("ValRl")), aBunit, aDim, aRvers, aRyear, aPeriod, aHB)
                                lFound = True
                            End If
                            CSingleton.Instance.DBEngine.CommitTrans()
                        Catch
                            CSingleton.Instance.DBEngine.Rollback()
                            Throw
                        Finally
                            lRl.Close()
                        End Try
                        lVgrl.MoveNext()
                    End While
                End If
            End If
        Catch ex As Exception
            Throw New CSAPConsAccessException(ex.Message, ex) With {.ErrorCode = ERR_VALIDATION, .MessageID = "0350", .Parameter = ex.Message}
        Finally
            If lQuery IsNot Nothing Then lQuery.Close()
            If lVg IsNot Nothing Then lVg.Close()
            If lVgrl IsNot Nothing Then lVgrl.Close()
        End Try
        Return lFound
    End Function

    ''' <summary>
    ''' Looks for FILC_DB rows of the slice whose two value columns differ: HWE and AW when aHB is
    ''' 1, otherwise HW1E and AW1. Rows are restricted to a KzAr other than KZAR_EMPTY and to the
    ''' twelve listed columns each holding one of the two listed codes. Each hit becomes an error
    ''' row in ValResult, and the function returns True if there was at least one.
    ''' </summary>
    Private Function CheckBreakdown(ByVal aDim As String, ByVal aRvers As String, ByVal aBunit As String, ByVal aRyear As String, ByVal aPeriod As String, ByVal aHB As Long) As Boolean
        Dim lValResult As DAO.Recordset = Nothing
        Dim lQueryRS As DAO.Recordset = Nothing
        Dim lFound As Boolean = False

        Dim lMessType As String = "E"

        Dim lSelect As String
        If aHB = 1 Then
            lSelect = "SELECT DISTINCTROW FILC_DB.HWE AS HW_E, FILC_DB.AW AS HW_AR, FILC_DB.Item, Item_T.Txtmi " & _
            "FROM FILC_DB INNER JOIN Item_T ON (FILC_DB.Item = Item_T.Item) AND (FILC_DB.Itclg = Item_T.Itclg) " & _
            "WHERE (((FILC_DB.AW) <> [FILC_DB]![HWE]) And ((FILC_DB.Dimen) = """ & SqlText(aDim) & """) And ((FILC_DB.Rvers) = """ & SqlText(aRvers) & """) " & _
            "And ((FILC_DB.bunit) = """ & SqlText(aBunit) & """) And ((FILC_DB.Ryear) = """ & SqlText(aRyear) & """) And ((FILC_DB.Perid) = """ & SqlText(aPeriod) & """) " & _
            "And ((FILC_DB.KzAr) <> """ & KZAR_EMPTY & """) And (sitem in (""NNNN"",""XXXX"")) And (buptr in (""NNNN"",""XXXX"")) " & _
            "And (tcurr in (""NNNN"",""XXXX"")) And (yracq in (""NNNN"",""XXXX"")) And (Addfld1 in (""NNNN"",""XXXX"")) And (Addfld2 in (""NNNN"",""XXXX"")) " & _
            "And (Addfld3 in (""NNNN"",""XXXX"")) And (Addfld4 in (""NNNN"",""XXXX"")) And (Addfld5 in (""NNNN"",""XXXX"")) And (Addfld6 in (""NNNN"",""XXXX"")) " & _
            "And (Addfld7 in (""NNNN"",""XXXX"")) And (Addfld8 in (""NNNN"",""XXXX""))) WITH OWNERACCESS OPTION;"
        Else
            lSelect = "SELECT DISTINCTROW FILC_DB.HW1E AS HW_E, FILC_DB.AW1 AS HW_AR, FILC_DB.Item, Item_T.Txtmi " & _
            "FROM FILC_DB INNER JOIN Item_T ON (FILC_DB.Item = Item_T.Item) AND (FILC_DB.Itclg = Item_T.Itclg) " & _
            "WHERE (((FILC_DB.AW1) <> [FILC_DB]![HW1E]) And ((FILC_DB.Dimen) = """ & SqlText(aDim) & """) And ((FILC_DB.Rvers) = """ & SqlText(aRvers) & """) " & _
            "And ((FILC_DB.bunit) = """ & SqlText(aBunit) & """) And ((FILC_DB.Ryear) = """ & SqlText(aRyear) & """) And ((FILC_DB.Perid) = """ & SqlText(aPeriod) & """) " & _
            "And ((FILC_DB.KzAr) <> """ & KZAR_EMPTY & """) And (sitem in (""NNNN"",""XXXX"")) And (buptr in (""NNNN"",""XXXX"")) " & _
            "And (tcurr in (""NNNN"",""XXXX"")) And (yracq in (""NNNN"",""XXXX"")) And (Addfld1 in (""NNNN"",""XXXX"")) And (Addfld2 in (""NNNN"",""XXXX"")) " & _
            "And (Addfld3 in (""NNNN"",""XXXX"")) And (Addfld4 in (""NNNN"",""XXXX"")) And (Addfld5 in (""NNNN"",""XXXX"")) And (Addfld6 in (""NNNN"",""XXXX"")) " & _
            "And (Addfld7 in (""NNNN"",""XXXX"")) And (Addfld8 in (""NNNN"",""XXXX""))) WITH OWNERACCESS OPTION;"
        End If

        Try
            lQueryRS = m_DB.OpenRecordset(lSelect)

            ' RecordCount above 0 only shows that at least one row exists, which is all the loop
            ' needs before calling MoveFirst.
            If lQueryRS.RecordCount > 0 Then
                lValResult = m_DB.OpenRecordset("ValResult", DAO.RecordsetTypeEnum.dbOpenTable)

                ' Rows are named R1, R2 and so on in query order under group SAP, so these names
                ' restart for each slice.
                Dim lRuleCounter As Integer = 1
                lQueryRS.MoveFirst()

                While Not lQueryRS.EOF
                    lValResult.AddNew()
                    MyGlobals.SetString(lValResult.Fields("Bunit"), aBunit)
                    MyGlobals.SetString(lValResult.Fields("Dimen"), aDim)
                    MyGlobals.SetString(lValResult.Fields("Rvers"), aRvers)
                    MyGlobals.SetString(lValResult.Fields("Ryear"), aRyear)
                    MyGlobals.SetString(lValResult.Fields("Perid"), aPeriod)
                    MyGlobals.SetInt64(lValResult.Fields("HB"), aHB - 1)
                    MyGlobals.SetString(lValResult.Fields("ValGr"), "SAP")
                    MyGlobals.SetString(lValResult.Fields("ValRl"), "R" & lRuleCounter.ToString(Globalization.CultureInfo.InvariantCulture))
                    MyGlobals.SetString(lValResult.Fields("Opert"), "<>")
                    ' Both values are stored as absolute numbers, so the sign is dropped. For
                    ' example, HW_E -100 and HW_AR -80 are stored as 100 and 80.
                    MyGlobals.SetString(lValResult.Fields("Reslt1"), Math.Abs(MyGlobals.GetDouble(lQueryRS.Fields("HW_E"))).ToString(Globalization.CultureInfo.InvariantCulture))
                    MyGlobals.SetString(lValResult.Fields("Reslt2"), Math.Abs(MyGlobals.GetDouble(lQueryRS.Fields("HW_AR"))).ToString(Globalization.CultureInfo.InvariantCulture))
                    MyGlobals.SetString(lValResult.Fields("MessType"), lMessType)
                    ' The text is the trimmed item, a colon, the trimmed item text and then the
                    ' parent's 467 message appended directly.
                    MyGlobals.SetString(lValResult.Fields("txt"), MyGlobals.GetString(lQueryRS.Fields("item")).TrimEnd() & ": " & _
                    MyGlobals.GetString(lQueryRS.Fields("Txtmi")).TrimEnd() & m_Parent.R3Message("467", Nothing))
                    lValResult.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
                    lFound = True
                    lRuleCounter += 1
                    lQueryRS.MoveNext()
                End While
            End If

        Finally
            If lQueryRS IsNot Nothing Then lQueryRS.Close()
            If lValResult IsNot Nothing Then lValResult.Close()
        End Try

        Return lFound
    End Function

    ''' <summary>
    ''' Deletes the slice's ValResult rows. The arguments are in the order Dim, Rvers, Ryear, Perid,
    ''' BUnit, HB, which differs from the other methods. It must run before CheckBreakdown and
    ''' ValidGoOn write new rows for the key, or PutVal would copy old results as well.
    ''' </summary>
    Private Sub InitValResult(ByVal aDim As String, ByVal aRvers As String, ByVal aRyear As String, ByVal aPerid As String, ByVal aBUnit As String, ByVal aHB As Int64)
        Dim lCommand As String

        ' The literals here use single quotes, so SqlText is told to double ' instead of ".
        lCommand = "DELETE DISTINCTROW ValResult.* FROM ValResult WHERE " & _
        "((ValResult.Dimen='" & SqlText(aDim, "'") & "') AND " & _
        "(ValResult.Rvers='" & SqlText(aRvers, "'") & "') AND " & _
        "(ValResult.Bunit='" & SqlText(aBUnit, "'") & "') AND " & _
        "(ValResult.Ryear='" & SqlText(aRyear, "'") & "') AND " & _
        "(ValResult.Perid='" & SqlText(aPerid, "'") & "') AND " & _
        "(ValResult.HB=" & (aHB - 1).ToString(Globalization.CultureInfo.InvariantCulture) & "));"
        m_DB.Execute(lCommand)
    End Sub

    ''' <summary>
    ''' Get Message for a given Message Nr. of the Access-Messages Table
    ''' </summary>
    ''' <param name="aMsgNo">String, Message number</param>
    ''' <returns>Message with all information got appended</returns>
    Private Function GetMessage(ByVal aMsgNo As String, ByVal aVar1 As String, ByVal aVar2 As String) As String
        ' The Static builder lives as long as this instance and is cleared on every call, so one
        ' call's text never carries into the next.
        Static lResult As New StringBuilder
        Dim lMsg As DAO.Recordset = Nothing
        Dim lLang As DAO.Recordset = Nothing
        Dim lCmd As String
        Dim lIndex As Integer
        Dim lSpras As String
        lResult.Clear()
        Try
            ' The language is read from the first row of the System table.
            lCmd = "Select [Langu] FROM System;"
            lLang = m_DB.OpenRecordset(lCmd)
            lSpras = MyGlobals.GetString(lLang.Fields("Langu"))

            lCmd = "SELECT DISTINCTROW Messages.LfdNr, Messages.MsgText " & _
            "FROM Messages WHERE ((Messages.Langu='" & SqlText(lSpras, "'") & "') AND (Messages.MsgNr='" & SqlText(aMsgNo, "'") & "')) ORDER BY Messages.LfdNr;"
            lMsg = m_DB.OpenRecordset(lCmd)

            ' Message lines are joined in LfdNr order. aVar1 follows the first line and aVar2 the
            ' second, each padded with spaces and only when not empty. For example, lines A, B, C
            ' with x and y give A x B y C. With no lines, the result is empty.
            lIndex = 1
            While Not lMsg.EOF
                lResult.Append(MyGlobals.GetString(lMsg.Fields("MsgText")).TrimEnd())

                Select Case lIndex
                    Case 1
                        If Not String.IsNullOrEmpty(aVar1) Then
                            lResult.Append(" ")
                            lResult.Append(aVar1)
                            lResult.Append(" ")
                        End If
                    Case 2
                        If Not String.IsNullOrEmpty(aVar2) Then
                            lResult.Append(" ")
                            lResult.Append(aVar2)
                            lResult.Append(" ")
                        End If
                End Select

                lMsg.MoveNext()
                lIndex += 1
            End While
        Finally
            If lLang IsNot Nothing Then
                lLang.Close()
            End If
            If lMsg IsNot Nothing Then
                lMsg.Close()
            End If
        End Try

        Return lResult.ToString()
    End Function

    ''' <summary>
    ''' Runs validation for every pending slice and appends the results to aMessages. A
    ''' CSAPConsAccessException in one slice becomes an error message and the next slice continues;
    ''' other exception types end the run. A second pass over the same slices then adds a heading
    ''' and each stored result message.
    ''' </summary>
    Public Sub Validate46(ByVal aMessages As IList(Of CMessageInfo))
        If aMessages Is Nothing Then
            Throw New ArgumentNullException("aMessages", "Paramenter aMessages is Nothing.")
        End If

        Dim lKommando As String
        Dim lQuery As DAO.QueryDef = Nothing
        Dim lGroup46 As DAO.Recordset = Nothing
        Dim lExcelValidations As DAO.Recordset = Nothing
        Dim lMessages As DAO.Recordset = Nothing
        Dim lFound As Boolean
        Dim lZvaText As String
        Dim lZvTexts(9) As String
        Try

            ' The same recordset is walked twice, once for validation and once for output, so it
            ' has to support MoveFirst.
            lGroup46 = MyGlobals.OpenQuery("GAXL_VALIDATION_TODO", m_DB).OpenRecordset()

            ' DLookup returns empty when VAL_FILC_DB has no rows or cannot be read. Only then are
            ' the rules converted; otherwise the existing operand rows are reused.
            If String.IsNullOrEmpty(DLookup("ValRl", "VAL_FILC_DB", "")) Then
                ConvertValidations()
            End If

            While Not lGroup46.EOF
                Try
                    ' A slice HB of 1 selects the first set of saved queries in
                    ' EvaluateValidations; any other value selects the second.
                    EvaluateValidations(MyGlobals.GetString(lGroup46.Fields("Dimen")), _
                    MyGlobals.GetString(lGroup46.Fields("Itclg")), MyGlobals.GetString(lGroup46.Fields("Rvers")), _
                    MyGlobals.GetString(lGroup46.Fields("Bunit")), MyGlobals.GetString(lGroup46.Fields("Ryear")), _
                    MyGlobals.GetString(lGroup46.Fields("Perid")), MyGlobals.GetInt64(lGroup46.Fields("HB")) = 1)
                    InitValResult(MyGlobals.GetString(lGroup46.Fields("Dimen")), MyGlobals.GetString(lGroup46.Fields("Rvers")), _
                    MyGlobals.GetString(lGroup46.Fields("Ryear")), MyGlobals.GetString(lGroup46.Fields("Perid")), _
                    MyGlobals.GetString(lGroup46.Fields("Bunit")), MyGlobals.GetInt64(lGroup46.Fields("HB")))
                    lFound = CheckBreakdown(MyGlobals.GetString(lGroup46.Fields("Dimen")), MyGlobals.GetString(lGroup46.Fields("Rvers")), _
                    MyGlobals.GetString(lGroup46.Fields("Bunit")), MyGlobals.GetString(lGroup46.Fields("Ryear")), _
                    MyGlobals.GetString(lGroup46.Fields("Perid")), MyGlobals.GetInt64(lGroup46.Fields("HB")))
                    ' ValidGoOn comes first in the OrElse, so it runs even when CheckBreakdown
                    ' already found something. For example, a breakdown hit with no failed rule
                    ' still yields True and no success row.
                    lFound = ValidGoOn(MyGlobals.GetString(lGroup46.Fields("Dimen")), MyGlobals.GetString(lGroup46.Fields("Rvers")), _
                    MyGlobals.GetString(lGroup46.Fields("Bunit")), MyGlobals.GetString(lGroup46.Fields("Ryear")), _
                    MyGlobals.GetString(lGroup46.Fields("Perid")), MyGlobals.GetInt64(lGroup46.Fields("HB"))) OrElse lFound
                    ' PutVal runs after both checks so that Val_Error and Val_State reflect every
                    ' row written for the slice.
                    PutVal(MyGlobals.GetString(lGroup46.Fields("Dimen")), MyGlobals.GetString(lGroup46.Fields("Rvers")), MyGlobals.GetString(lGroup46.Fields("Bunit")), _
                    MyGlobals.GetString(lGroup46.Fields("Ryear")), MyGlobals.GetString(lGroup46.Fields("Perid")), _
                    MyGlobals.GetInt64(lGroup46.Fields("HB")))
                    If Not lFound Then
                        InsertSuccessMessage(MyGlobals.GetString(lGroup46.Fields("Dimen")), MyGlobals.GetString(lGroup46.Fields("Rvers")), _
                        MyGlobals.GetString(lGroup46.Fields("Bunit")), MyGlobals.GetString(lGroup46.Fields("Ryear")), _
                        MyGlobals.GetString(lGroup46.Fields("Perid")), MyGlobals.GetInt64(lGroup46.Fields("HB")))
                    End If
                Catch ex As CSAPConsAccessException
                    ' Exceptions from ValidGoOn use their own message ID, with the exception text
                    ' as both variables. Any other code is reported through message 0350 with the
                    ' code and message ID as the variables.
                    If ex.ErrorCode = ERR_VALIDATION Then
                        aMessages.Add(New CMessageInfo() With {.Row = -2, .Column = -2, .Message = GetMessage(ex.MessageID, ex.Parameter, ex.Parameter), .MessageType = MessageType.Error})
                    Else
                        aMessages.Add(New CMessageInfo() With {.Row = -2, .Column = -2, .Message = GetMessage("0350", ex.ErrorCode.ToString(), ex.MessageID), .MessageType = MessageType.Error})
                    End If
                End Try

                lGroup46.MoveNext()
            End While

            ' The LIKE pattern matches ZV followed by exactly one digit, so at most ten texts are
            ' read. Each text is stored at its row position in text_id order, counted from 0, and
            ' the output loop indexes them by HB - 1, so HB 1 uses the first text.
            lKommando = "select descr from GAXL_PROGRAM_TEXTS where text_id like ""ZV[0-9]"" order by text_id"
            lExcelValidations = m_DB.OpenRecordset(lKommando)
            While Not lExcelValidations.EOF
                lZvTexts(lExcelValidations.AbsolutePosition Mod 10) = MyGlobals.GetString(lExcelValidations.Fields("descr"))
                lExcelValidations.MoveNext()
            End While
            lExcelValidations.Close()

            ' Get the Breakdown message
            lKommando = "Select descr from GAXL_PROGRAM_TEXTS where text_id = ""ZVA"""
            lExcelValidations = m_DB.OpenRecordset(lKommando)
            If lExcelValidations.EOF Then
                ' When no ZVA row exists, a template of five numbered placeholders is used
                ' instead.
                lZvaText = "&0 &1 &2 &3 &4"
            Else
                lZvaText = MyGlobals.GetString(lExcelValidations.Fields("descr"))
            End If
            lExcelValidations.Close()

            ' Get the Missing-Hierarchy Text 
            lKommando = "Select descr from GAXL_PROGRAM_TEXTS where text_id = ""ZMT"""
            lExcelValidations = m_DB.OpenRecordset(lKommando)
            If lExcelValidations.EOF Then
                g_MissText = "No information available"
            Else
                g_MissText = MyGlobals.GetString(lExcelValidations.Fields("descr"))
            End If
            lExcelValidations.Close()

            ' MoveFirst fails on an empty recordset: with no slice written there is nothing to show.
            If lGroup46.RecordCount > 0 Then lGroup46.MoveFirst()
            ' The result query is opened once. ReplaceParameterQuery is called with the current
            ' slice row before each OpenRecordset.
            lQuery = MyGlobals.OpenQuery("GAXL_VALIDATION_RESULT", m_DB)

            While Not lGroup46.EOF
                ' Adds one informational heading per slice, built from the slice row and the ZV
                ' text chosen by its HB.
                aMessages.Add(New CMessageInfo() With {.Row = -2, .Column = -2, .Message = MyGlobals.R3Message(lGroup46, lZvTexts(MyGlobals.GetInt64(lGroup46.Fields("HB")) - 1)), _
                .MessageType = MessageType.Info})

                ReplaceParameterQuery(lQuery, lGroup46)
                lMessages = lQuery.OpenRecordset()
                Try
                    While Not lMessages.EOF
                        ' Level 0 maps to error, 1 to warning and 2 to info. Any other level is
                        ' logged and shown as an error, so no result is lost.
                        Dim lLevel As Integer = CInt(MyGlobals.GetInt(lMessages.Fields("level")))
                        Dim lType As MessageType
                        Select Case lLevel
                            Case 0
                                lType = MessageType.Error
                            Case 1
                                lType = MessageType.Warning
                            Case 2
                                lType = MessageType.Info
                            Case Else
                                GAXL.m_Logger.Error("Cannot recognize the message type (0=error, 1=warning, 2=info), current value: " & CStr(lLevel))
                                lType = MessageType.Error
                        End Select

                        aMessages.Add(New CMessageInfo() With {.Row = -2, .Column = -2, .Message = MyGlobals.R3Message(lMessages, lZvaText), _
                        .MessageType = lType})
                        lMessages.MoveNext()
                    End While
                Finally
                    ' Each slice's result recordset is closed even when building a message fails.
                    lMessages.Close()
                End Try
                lGroup46.MoveNext()
            End While
            ProfilePrint()
        Finally
            ' The slice recordset and the result query are closed whether or not the run finished.
            If lGroup46 IsNot Nothing Then
                lGroup46.Close()
            End If
            If lQuery IsNot Nothing Then
                lQuery.Close()
            End If
        End Try
    End Sub

#End Region

End Class
