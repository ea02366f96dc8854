Imports SAPConsBase
Imports System.Globalization

Partial Friend Class Validation
#Region " Constants "

    ''' <summary>
    ''' Marker GetOperand returns when an operand query yields two or more rows. When both operands
    ''' of a comparison equal it, Formel compares m_RecordSet1 and m_RecordSet2 row by row instead
    ''' of comparing two numbers. Two ordinary single values that both happen to equal it take the
    ''' same path.
    ''' </summary>
    Private Const STRANGE_DOUBLE As Double = 0.1234
    ''' <summary>
    ''' Text Formel writes into a formula row's Reslt when no result could be formed, for example
    ''' when both comparison operands are zero or an operand has the wrong type. Parsing it back as
    ''' a number fails, so Formel then returns Nothing.
    ''' </summary>
    Private Const NO_VALID As String = "NoValid"

#End Region

#Region "Members"

    ''' <summary>
    ''' Both references are set once in the constructor and never replaced. m_Parent is only handed
    ''' on to Validation_46 in validate.
    ''' </summary>
    Private ReadOnly m_Parent As GAXL
    Private ReadOnly m_DB As Microsoft.Office.Interop.Access.Dao.Database

#End Region

#Region "Error Codes"

    Private Const ERR_VALIDATION As Integer = 30000

#End Region

#Region "Global Variables"

    ''' <summary>
    ''' The formula rows of the rule being evaluated. Formel and GetOperand move the current row of
    ''' g_FormelRS, so code that evaluates a nested operand must find the caller's row again before
    ''' writing to it.
    ''' </summary>
    Private g_FormelQuery As Microsoft.Office.Interop.Access.Dao.QueryDef
    Private g_FormelRS As Microsoft.Office.Interop.Access.Dao.Recordset
    ''' <summary>
    ''' Copies of the first and second multi-row operand results, filled by GetOperand and read by
    ''' CompareDynasetFields and by every _Dyn comparison.
    ''' </summary>
    Private m_RecordSet1 As Microsoft.Office.Interop.Access.Dao.Recordset
    Private m_RecordSet2 As Microsoft.Office.Interop.Access.Dao.Recordset
    ''' <summary>
    ''' Its current row is the unit of work. Every query and every new result row takes parameters
    ''' or values from it, and validate walks it twice, first to validate and then to collect
    ''' messages.
    ''' </summary>
    Private g_TodoRS As Microsoft.Office.Interop.Access.Dao.Recordset
    ''' <summary>
    ''' Copied from validate's aCheckBdwn. It only decides whether CheckBreakdown writes errors
    ''' ("E") or warnings ("W").
    ''' </summary>
    Private g_CheckBreakdown As Boolean
    Private g_MissText As String
    ''' <summary>
    ''' Names of the fields that both multi-row results share, filled from index 1 upward. Index 0
    ''' is never read. The first empty entry ends every key comparison in the _Dyn methods.
    ''' </summary>
    Private g_CompFields(5) As String

    ''' <summary>
    ''' HW values of the row pair currently compared in a _Dyn method, with null read as 0. The same
    ''' values are also written to ValSet_Result.
    ''' </summary>
    Private g_ValDyn1LC As Double
    Private g_ValDyn2LC As Double

    Private g_ValGroup As String

    ''' <summary>
    ''' Op3 text of the leaf operand being resolved. GetOperand reads it either as a number or as
    ''' the name of a stored query.
    ''' </summary>
    Private g_SQL As String

    ''' <summary>
    ''' Empty before each rule's first Formel call and "*" afterwards. It decides whether Formel
    ''' takes the recordset's current row or searches by Seqnr.
    ''' </summary>
    Private g_FlagFirstFormRow As String
    Private g_FlagNewFormular As String
    ''' <summary>
    ''' Toggles between empty and "*" so that multi-row operand results go alternately into
    ''' m_RecordSet1 and m_RecordSet2.
    ''' </summary>
    Private g_FlagDyn As String
    ''' <summary>
    ''' Set to "X" whenever CheckBreakdown or Check_T868 writes a finding.
    ''' </summary>
    Private g_FlagEnd As String
    ''' <summary>
    ''' Cleared by validate. Valid_GoOn sets it to "9" for a group "9" without rules and to "X" for
    ''' any other group without rules.
    ''' </summary>
    Private g_FlagNoRules As String

    Private g_NumError As Double
    Private g_NumWarning As Double

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Rejects Nothing for either argument, so the other members use m_Parent and m_DB without
    ''' checking them.
    ''' </summary>
    Public Sub New(ByVal aParent As GAXL, ByVal aDB As Microsoft.Office.Interop.Access.Dao.Database)
        If aParent Is Nothing Then Throw New ArgumentNullException("aParent", "Paramenter aParent is noghing.")
        If aDB Is Nothing Then Throw New ArgumentNullException("aDB", "Paramenter aDB is noghing.")

        m_Parent = aParent
        m_DB = aDB
    End Sub

#End Region

    Public Sub CheckBreakdown()
        Dim colRecord As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim MsgType As String
        Dim queryName As String
        Dim Query As Microsoft.Office.Interop.Access.Dao.QueryDef
        Dim NewRst1 As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim intSeqnr As Integer

        If g_CheckBreakdown Then
            MsgType = "E"
        Else
            MsgType = "W"
        End If

        ' HB = 0 selects Val_BreakCheck; any other value, including 2 or more, selects
        ' Val_BreakCheck_HB2.
        If MyGlobals.GetInt32(g_TodoRS.Fields("HB")) = 0 Then
            queryName = "Val_BreakCheck"
        Else
            queryName = "Val_BreakCheck_HB2"
        End If

        Query = m_DB.QueryDefs(queryName)
        MyGlobals.ReplaceParameterQuery(Query, g_TodoRS)

        NewRst1 = Query.OpenRecordset

        ' RecordCount is used only as a non-empty test. On an empty result the ValResult table is
        ' never opened.
        If NewRst1.RecordCount > 0 Then

            Try
                colRecord = m_DB.OpenRecordset("ValResult", Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenTable)

                intSeqnr = 1
                NewRst1.MoveFirst()

                Do While Not NewRst1.EOF

                    colRecord.AddNew()

                    MyGlobals.RecordCopy(colRecord, g_TodoRS)

                    MyGlobals.SetString(colRecord.Fields("ValGr"), "SAP")
                    MyGlobals.SetString(colRecord.Fields("ValRl"), "R" & intSeqnr.ToString(CultureInfo.InvariantCulture))
                    MyGlobals.SetString(colRecord.Fields("Opert"), "<>")
                    ' Both results are stored as invariant-culture text of their absolute value,
                    ' so the sign is lost: an HW_E of -1250.5 is stored as "1250.5".
                    MyGlobals.SetString(colRecord.Fields("Reslt1"), Math.Abs(MyGlobals.GetDouble(NewRst1.Fields("HW_E"))).ToString(CultureInfo.InvariantCulture))
                    MyGlobals.SetString(colRecord.Fields("Reslt2"), Math.Abs(MyGlobals.GetDouble(NewRst1.Fields("HW_AR"))).ToString(CultureInfo.InvariantCulture))
                    MyGlobals.SetString(colRecord.Fields("MessType"), MsgType)
                    ' The text is the trimmed item and Txtmi joined by ": ", followed by the text
                    ' of message 0467 exactly as get_message builds it, including its padding
                    ' spaces.
                    MyGlobals.SetString(colRecord.Fields("txt"), MyGlobals.GetString(NewRst1.Fields("item")).TrimEnd() & ": " & _
                        MyGlobals.GetString(NewRst1.Fields("Txtmi")).TrimEnd() & get_message("0467"))

                    Call colRecord.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)

                    g_FlagEnd = "X"
                    intSeqnr = intSeqnr + 1

                    Call NewRst1.MoveNext()
                Loop
            Finally
                ' The table is closed even when a field write or Update throws.
                If colRecord IsNot Nothing Then colRecord.Close()
            End Try
        End If
        NewRst1.Close()
    End Sub

    Public Sub Check_T868()

        Dim msgtype As String
        Dim colRecord As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim newRst1 As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim queryName As String
        Dim intSeqnr As Integer

        msgtype = "E"

        intSeqnr = 1

        If MyGlobals.GetInt32(g_TodoRS.Fields("HB")) = 1 Then
            queryName = "Val_Check_T868B"

            Dim query As Microsoft.Office.Interop.Access.Dao.QueryDef = m_DB.QueryDefs(queryName)
            MyGlobals.ReplaceParameterQuery(query, g_TodoRS)

            newRst1 = query.OpenRecordset
            If newRst1.RecordCount > 0 Then

                colRecord = m_DB.OpenRecordset("ValResult", Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenTable)

                Call newRst1.MoveFirst()

                Do While Not newRst1.EOF

                    Call colRecord.AddNew()

                    MyGlobals.RecordCopy(colRecord, g_TodoRS)

                    MyGlobals.SetString(colRecord.Fields("ValGr"), "SAP")
                    MyGlobals.SetString(colRecord.Fields("ValRl"), "T" & intSeqnr.ToString(CultureInfo.InvariantCulture))
                    MyGlobals.SetString(colRecord.Fields("Opert"), "<>")
                    ' SumHW and DBHW are stored as absolute values in invariant text, as in
                    ' CheckBreakdown.
                    MyGlobals.SetString(colRecord.Fields("Reslt1"), Math.Abs(MyGlobals.GetDouble(newRst1.Fields("SumHW"))).ToString(CultureInfo.InvariantCulture))
                    MyGlobals.SetString(colRecord.Fields("Reslt2"), Math.Abs(MyGlobals.GetDouble(newRst1.Fields("DBHW"))).ToString(CultureInfo.InvariantCulture))
                    MyGlobals.SetString(colRecord.Fields("MessType"), msgtype)
                    ' Ritem, trimmed, is the first variable of message B028, so get_message places
                    ' it after the message's first text row.
                    MyGlobals.SetString(colRecord.Fields("txt"), get_message("B028", MyGlobals.GetString(newRst1.Fields("Ritem")).TrimEnd(), "", ""))

                    Call colRecord.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)

                    g_FlagEnd = "X"
                    intSeqnr = intSeqnr + 1

                    Call newRst1.MoveNext()

                Loop
                Call colRecord.Close()
            End If
            newRst1.Close()
        End If

    End Sub

    ''' <summary>
    ''' Collects the fields named in both multi-row results before their HW field, matched without
    ''' regard to case, into g_CompFields from index 1, using m_RecordSet1's spelling. Both
    ''' recordsets must contain a field named HW, because each scan stops only there. Example:
    ''' fields Item, Sityp, HW against Sityp, Bunit, Item, HW give Item at 1 and Sityp at 2; Bunit
    ''' is ignored.
    ''' </summary>
    Public Sub CompareDynasetFields()

        Dim i As Integer
        Dim j As Integer
        Dim h As Integer

        ' Cleared first, so that no name of an earlier comparison is left behind.
        Array.Clear(g_CompFields, 0, g_CompFields.Length)
        i = 1
        j = 0

        ' The outer scan follows m_RecordSet1's field order, so that order decides the order of
        ' the key names. Fields after HW are never considered in either recordset.
        Do While String.Compare(m_RecordSet1.Fields(j).Name, "HW", StringComparison.InvariantCultureIgnoreCase) <> 0

            h = 0

            Do While String.Compare(m_RecordSet2.Fields(h).Name, "HW", StringComparison.InvariantCultureIgnoreCase) <> 0

                If String.Compare(m_RecordSet1.Fields(j).Name, m_RecordSet2.Fields(h).Name, StringComparison.InvariantCultureIgnoreCase) = 0 Then
                    g_CompFields(i) = m_RecordSet1.Fields(j).Name
                    i = i + 1
                End If

                h = h + 1
            Loop

            j = j + 1
        Loop

    End Sub
    ''' <summary>
    ''' Evaluates the formula row with Seqnr aSeqnr of the current rule, stores the outcome as text
    ''' in its Reslt field and returns it: True or False as a Boolean, a number as a Double, and
    ''' Nothing for NoValid. Operands that are themselves formula
    ''' rows go through GetOperand, which calls back into Formel, so a formula is worked out depth
    ''' first.
    ''' </summary>
    Private Function Formel(ByVal aValRl As String, _
                    ByVal aSeqnr As String) As Object

        Dim strAktValRl As String
        Dim ItemOperator As String
        Dim valueFeld1 As String
        Dim valueFeld2 As String
        Dim colRecord As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim FeldObj1 As Object
        Dim FeldObj2 As Object
        Dim X As Boolean?
        Dim Y As Boolean?
        Dim Result1 As Double
        Dim Result2 As Double
        Dim Result As Boolean?
        Dim Result4 As Double?
        Dim resultText As String = NO_VALID

        colRecord = m_DB.OpenRecordset("ValResult", Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenTable)

        Dim colSQL As Microsoft.Office.Interop.Access.Dao.QueryDef = m_DB.QueryDefs("ValResult_Change")

        ' On a rule's first call the flag is still empty, so the row ValRl_Select returned first
        ' is taken as the formula root without searching. Every later call searches by Seqnr, with
        ' single quotes doubled for the criteria string.
        If String.Compare(g_FlagFirstFormRow, "*", StringComparison.InvariantCultureIgnoreCase) <> 0 Then
            g_FlagFirstFormRow = "*"
        Else
            Call g_FormelRS.FindFirst("Seqnr = '" & Replace(aSeqnr, "'", "''") & "'")
        End If

        ' A Seqnr that is not found, or a row whose Opert is null, returns Nothing here and leaves
        ' Reslt unwritten. Rows without an operator are leaves, and only GetOperand reads those.
        If Not g_FormelRS.NoMatch AndAlso Not MyGlobals.IsDBNull(g_FormelRS.Fields("Opert")) Then

            strAktValRl = MyGlobals.GetString(g_FormelRS.Fields("ValRl"))

            ItemOperator = MyGlobals.GetString(g_FormelRS.Fields("Opert")).Trim

            valueFeld1 = MyGlobals.GetString(g_FormelRS.Fields("Op1"))

            valueFeld2 = MyGlobals.GetString(g_FormelRS.Fields("Op2"))

            ' Each branch resolves its operands first, so the formula rows below this one get
            ' their Reslt before this row gets its own. Comparison and arithmetic accept only
            ' Double or Nothing operands, and the logical operators only Boolean or Nothing. Any
            ' other operand type leaves the result empty, and Reslt becomes NoValid.
            Select Case ItemOperator
                Case "="
                    FeldObj1 = GetOperand(strAktValRl, valueFeld1)
                    FeldObj2 = GetOperand(strAktValRl, valueFeld2)

                    ' CDbl turns Nothing into 0, so an unresolved numeric operand compares as
                    ' zero, and with both sides zero V_Equal returns Nothing. Both operands equal
                    ' to STRANGE_DOUBLE means both came from multi-row queries, so the rows of
                    ' m_RecordSet1 and m_RecordSet2 are compared pair by pair for rule aValRl.
                    If (FeldObj1 Is Nothing OrElse TypeOf FeldObj1 Is Double) AndAlso (FeldObj2 Is Nothing OrElse TypeOf FeldObj2 Is Double) Then

                        Result1 = CDbl(FeldObj1)
                        Result2 = CDbl(FeldObj2)

                        If Result1 = STRANGE_DOUBLE AndAlso Result2 = STRANGE_DOUBLE Then
                            Result = V_Equal_Dyn(aValRl)
                        Else
                            Result = V_Equal(Result1, Result2)
                        End If
                    End If

                    ' A Boolean? with a value prints as "True" or "False". Without one, resultText
                    ' keeps NoValid.
                    If Result.HasValue Then resultText = Result.ToString()

                    g_FormelRS.Edit()
                    MyGlobals.SetString(g_FormelRS.Fields("Reslt"), resultText)
                    Call g_FormelRS.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)

                ' Same scheme as "=". V_NotEqual gives Nothing when both values are zero, and
                ' V_NotEqual_Dyn logs every key-matched pair whose values are equal.
                Case "<>"
                    FeldObj1 = GetOperand(strAktValRl, valueFeld1)
                    FeldObj2 = GetOperand(strAktValRl, valueFeld2)

                    If (FeldObj1 Is Nothing OrElse TypeOf FeldObj1 Is Double) AndAlso (FeldObj2 Is Nothing OrElse TypeOf FeldObj2 Is Double) Then
                        Result1 = CDbl(FeldObj1)
                        Result2 = CDbl(FeldObj2)

                        If Result1 = STRANGE_DOUBLE AndAlso Result2 = STRANGE_DOUBLE Then
                            Result = V_NotEqual_Dyn(aValRl)
                        Else
                            Result = V_NotEqual(Result1, Result2)
                        End If
                    End If

                    If Result.HasValue Then resultText = Result.ToString()

                    g_FormelRS.Edit()
                    MyGlobals.SetString(g_FormelRS.Fields("Reslt"), resultText)
                    Call g_FormelRS.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)

                ' V_Greater_Dyn returns False rather than Nothing when no pair of rows shares its
                ' key values, so this branch never writes NoValid on the row-by-row path.
                Case ">"
                    FeldObj1 = GetOperand(strAktValRl, valueFeld1)
                    FeldObj2 = GetOperand(strAktValRl, valueFeld2)

                    If (FeldObj1 Is Nothing OrElse TypeOf FeldObj1 Is Double) AndAlso (FeldObj2 Is Nothing OrElse TypeOf FeldObj2 Is Double) Then
                        Result1 = CDbl(FeldObj1)
                        Result2 = CDbl(FeldObj2)

                        If Result1 = STRANGE_DOUBLE AndAlso Result2 = STRANGE_DOUBLE Then
                            Result = V_Greater_Dyn(aValRl)
                        Else
                            Result = V_Greater(Result1, Result2)
                        End If
                    End If

                    If Result.HasValue Then resultText = Result.ToString()

                    g_FormelRS.Edit()
                    MyGlobals.SetString(g_FormelRS.Fields("Reslt"), resultText)
                    Call g_FormelRS.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)

                Case ">="
                    FeldObj1 = GetOperand(strAktValRl, valueFeld1)
                    FeldObj2 = GetOperand(strAktValRl, valueFeld2)

                    If (FeldObj1 Is Nothing OrElse TypeOf FeldObj1 Is Double) AndAlso (FeldObj2 Is Nothing OrElse TypeOf FeldObj2 Is Double) Then
                        Result1 = CDbl(FeldObj1)
                        Result2 = CDbl(FeldObj2)

                        If Result1 = STRANGE_DOUBLE AndAlso Result2 = STRANGE_DOUBLE Then
                            Result = V_GreaterEqual_Dyn(aValRl)
                        Else
                            Result = V_GreaterEqual(Result1, Result2)
                        End If
                    End If

                    If Result.HasValue Then resultText = Result.ToString()

                    g_FormelRS.Edit()
                    MyGlobals.SetString(g_FormelRS.Fields("Reslt"), resultText)
                    Call g_FormelRS.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)

                Case "<"
                    FeldObj1 = GetOperand(strAktValRl, valueFeld1)
                    FeldObj2 = GetOperand(strAktValRl, valueFeld2)

                    If (FeldObj1 Is Nothing OrElse TypeOf FeldObj1 Is Double) AndAlso (FeldObj2 Is Nothing OrElse TypeOf FeldObj2 Is Double) Then
                        Result1 = CDbl(FeldObj1)
                        Result2 = CDbl(FeldObj2)

                        If Result1 = STRANGE_DOUBLE AndAlso Result2 = STRANGE_DOUBLE Then
                            Result = V_Lower_Dyn(aValRl)
                        Else
                            Result = V_Lower(Result1, Result2)
                        End If
                    End If

                    If Result.HasValue Then resultText = Result.ToString()

                    g_FormelRS.Edit()
                    MyGlobals.SetString(g_FormelRS.Fields("Reslt"), resultText)
                    Call g_FormelRS.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)

                Case "<="
                    FeldObj1 = GetOperand(strAktValRl, valueFeld1)
                    FeldObj2 = GetOperand(strAktValRl, valueFeld2)

                    If (FeldObj1 Is Nothing OrElse TypeOf FeldObj1 Is Double) AndAlso (FeldObj2 Is Nothing OrElse TypeOf FeldObj2 Is Double) Then
                        Result1 = CDbl(FeldObj1)
                        Result2 = CDbl(FeldObj2)

                        If Result1 = STRANGE_DOUBLE AndAlso Result2 = STRANGE_DOUBLE Then
                            Result = V_LowerEqual_Dyn(aValRl)
                        Else
                            Result = V_LowerEqual(Result1, Result2)
                        End If
                    End If

                    If Result.HasValue Then resultText = Result.ToString()

                    g_FormelRS.Edit()
                    MyGlobals.SetString(g_FormelRS.Fields("Reslt"), resultText)
                    Call g_FormelRS.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)

                ' A Nothing operand becomes False before V_And is called, so V_And always gets two
                ' values here and yields True or False. Example: an unresolved left side and a
                ' True right side give False.
                Case "AND"
                    FeldObj1 = GetOperand(strAktValRl, valueFeld1)
                    FeldObj2 = GetOperand(strAktValRl, valueFeld2)

                    If (FeldObj1 Is Nothing OrElse TypeOf FeldObj1 Is Boolean) AndAlso (FeldObj2 Is Nothing OrElse TypeOf FeldObj2 Is Boolean) Then
                        X = If(FeldObj1 Is Nothing, False, CBool(FeldObj1))
                        Y = If(FeldObj2 Is Nothing, False, CBool(FeldObj2))

                        Result = V_And(X, Y)
                    End If

                    If Result.HasValue Then resultText = Result.ToString()

                    g_FormelRS.Edit()
                    MyGlobals.SetString(g_FormelRS.Fields("Reslt"), resultText)
                    Call g_FormelRS.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)

                ' As with AND, an unresolved operand counts as False, so Nothing OR True gives
                ' True and Nothing OR Nothing gives False.
                Case "OR"
                    FeldObj1 = GetOperand(strAktValRl, valueFeld1)
                    FeldObj2 = GetOperand(strAktValRl, valueFeld2)

                    If (FeldObj1 Is Nothing OrElse TypeOf FeldObj1 Is Boolean) AndAlso (FeldObj2 Is Nothing OrElse TypeOf FeldObj2 Is Boolean) Then
                        X = If(FeldObj1 Is Nothing, False, CBool(FeldObj1))
                        Y = If(FeldObj2 Is Nothing, False, CBool(FeldObj2))

                        Result = V_Or(X, Y)

                    End If

                    If Result.HasValue Then resultText = Result.ToString()

                    g_FormelRS.Edit()
                    MyGlobals.SetString(g_FormelRS.Fields("Reslt"), resultText)
                    Call g_FormelRS.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)

                ' Only Op1 is read. Nothing becomes False, so NOT of an unresolved operand yields
                ' True.
                Case "NOT"
                    FeldObj1 = GetOperand(strAktValRl, valueFeld1)

                    If FeldObj1 Is Nothing OrElse TypeOf FeldObj1 Is Boolean Then
                        X = If(FeldObj1 Is Nothing, False, CBool(FeldObj1))
                        Result = V_Not(X)
                    End If

                    If Result.HasValue Then resultText = Result.ToString()

                    g_FormelRS.Edit()
                    MyGlobals.SetString(g_FormelRS.Fields("Reslt"), resultText)
                    Call g_FormelRS.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)

                ' Arithmetic results are rounded to two decimals by Truncate and stored as
                ' invariant text: 1.5 + 2.625 = 4.125 becomes 4.13, stored as "4.13".
                Case "+"
                    FeldObj1 = GetOperand(strAktValRl, valueFeld1)
                    FeldObj2 = GetOperand(strAktValRl, valueFeld2)

                    If (FeldObj1 Is Nothing OrElse TypeOf FeldObj1 Is Double) AndAlso (FeldObj2 Is Nothing OrElse TypeOf FeldObj2 Is Double) Then
                        Result1 = CDbl(FeldObj1)
                        Result2 = CDbl(FeldObj2)

                        Result4 = V_Plus(Result1, Result2)
                    End If

                    If Result4.HasValue Then resultText = Result4.Value.ToString(System.Globalization.CultureInfo.InvariantCulture)

                    g_FormelRS.Edit()
                    MyGlobals.SetString(g_FormelRS.Fields("Reslt"), resultText)
                    Call g_FormelRS.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)

                Case "-"
                    FeldObj1 = GetOperand(strAktValRl, valueFeld1)
                    FeldObj2 = GetOperand(strAktValRl, valueFeld2)

                    If (FeldObj1 Is Nothing OrElse TypeOf FeldObj1 Is Double) AndAlso (FeldObj2 Is Nothing OrElse TypeOf FeldObj2 Is Double) Then
                        Result1 = CDbl(FeldObj1)
                        Result2 = CDbl(FeldObj2)

                        Result4 = V_Minus(Result1, Result2)
                    End If

                    If Result4.HasValue Then resultText = Result4.Value.ToString(System.Globalization.CultureInfo.InvariantCulture)

                    g_FormelRS.Edit()
                    MyGlobals.SetString(g_FormelRS.Fields("Reslt"), resultText)
                    Call g_FormelRS.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)

                ' V_Div returns Nothing for 0 / 0, which leaves NoValid. A non-zero value divided
                ' by zero throws error code 360, which rolls back the whole rule in Valid_GoOn.
                Case "/"
                    FeldObj1 = GetOperand(strAktValRl, valueFeld1)
                    FeldObj2 = GetOperand(strAktValRl, valueFeld2)

                    If (FeldObj1 Is Nothing OrElse TypeOf FeldObj1 Is Double) AndAlso (FeldObj2 Is Nothing OrElse TypeOf FeldObj2 Is Double) Then
                        Result1 = CDbl(FeldObj1)
                        Result2 = CDbl(FeldObj2)

                        Result4 = V_Div(Result1, Result2)
                    End If

                    If Result4.HasValue Then resultText = Result4.Value.ToString(System.Globalization.CultureInfo.InvariantCulture)

                    g_FormelRS.Edit()
                    MyGlobals.SetString(g_FormelRS.Fields("Reslt"), resultText)
                    Call g_FormelRS.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)

                Case "*"
                    FeldObj1 = GetOperand(strAktValRl, valueFeld1)
                    FeldObj2 = GetOperand(strAktValRl, valueFeld2)

                    If (FeldObj1 Is Nothing OrElse TypeOf FeldObj1 Is Double) AndAlso (FeldObj2 Is Nothing OrElse TypeOf FeldObj2 Is Double) Then
                        Result1 = CDbl(FeldObj1)
                        Result2 = CDbl(FeldObj2)

                        Result4 = V_Mul(Result1, Result2)
                    End If

                    If Result4.HasValue Then resultText = Result4.Value.ToString(System.Globalization.CultureInfo.InvariantCulture)

                    g_FormelRS.Edit()
                    MyGlobals.SetString(g_FormelRS.Fields("Reslt"), resultText)
                    Call g_FormelRS.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)

                ' Implication is False only for True -> False. An unresolved left side counts as
                ' False, so it yields True whatever the right side is.
                Case "->"
                    FeldObj1 = GetOperand(strAktValRl, valueFeld1)
                    FeldObj2 = GetOperand(strAktValRl, valueFeld2)

                    If (FeldObj1 Is Nothing OrElse TypeOf FeldObj1 Is Boolean) AndAlso (FeldObj2 Is Nothing OrElse TypeOf FeldObj2 Is Boolean) Then
                        X = If(FeldObj1 Is Nothing, False, CBool(FeldObj1))
                        Y = If(FeldObj2 Is Nothing, False, CBool(FeldObj2))

                        Result = V_Impl(X, Y)
                    End If

                    If Result.HasValue Then resultText = Result.ToString()

                    g_FormelRS.Edit()
                    MyGlobals.SetString(g_FormelRS.Fields("Reslt"), resultText)
                    Call g_FormelRS.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)

                ' Equivalence is True when both sides agree. Two unresolved operands both count as
                ' False and therefore give True.
                Case "<->"
                    FeldObj1 = GetOperand(strAktValRl, valueFeld1)
                    FeldObj2 = GetOperand(strAktValRl, valueFeld2)

                    If (FeldObj1 Is Nothing OrElse TypeOf FeldObj1 Is Boolean) AndAlso (FeldObj2 Is Nothing OrElse TypeOf FeldObj2 Is Boolean) Then
                        X = If(FeldObj1 Is Nothing, False, CBool(FeldObj1))
                        Y = If(FeldObj2 Is Nothing, False, CBool(FeldObj2))

                        Result = V_Aeqv(X, Y)
                    End If

                    If Result.HasValue Then resultText = Result.ToString()

                    g_FormelRS.Edit()
                    MyGlobals.SetString(g_FormelRS.Fields("Reslt"), resultText)
                    Call g_FormelRS.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)
            End Select

            ' A Boolean result is returned as it is. Otherwise the Reslt text just written is
            ' parsed back: "4.13" gives the Double 4.13 and "NoValid" gives Nothing. For an
            ' operator no case lists, Reslt is left unchanged and its earlier text decides the
            ' return value.
            colRecord.Close()
            If Result.HasValue Then Return Result.Value
            Return If(Double.TryParse(MyGlobals.GetString(g_FormelRS.Fields("Reslt")), NumberStyles.Float, CultureInfo.InvariantCulture, Result1), CObj(Result1), Nothing)
        End If

        colRecord.Close()
        Return Nothing

    End Function

    ''' <summary>
    ''' Routes one operand parameter into the output it belongs to. The name test is case-sensitive,
    ''' so "pitem" is rejected. PSumItem and PItem both fill aItem, and the later one in ParamN
    ''' order wins. Any other name throws ArgumentException, which no caller here catches below
    ''' validate, so it rolls back the rule and leaves validate.
    ''' </summary>
    Public Sub GetParameterForFactor(ByVal aParam As String, ByVal aValue As String, _
                                     ByRef aItclg As String, _
                                     ByRef aItem As String, _
                                     ByRef aSityp As String, _
                                     ByRef aSitem As String)

        If String.Compare(aParam, "PItclg", StringComparison.InvariantCulture) = 0 Then
            aItclg = aValue
        ElseIf String.Compare(aParam, "PSumItem", StringComparison.InvariantCulture) = 0 Then
            aItem = aValue
        ElseIf String.Compare(aParam, "PItem", StringComparison.InvariantCulture) = 0 Then
            aItem = aValue
        ElseIf String.Compare(aParam, "PSityp", StringComparison.InvariantCulture) = 0 Then
            aSityp = aValue
        ElseIf String.Compare(aParam, "PSitem", StringComparison.InvariantCulture) = 0 Then
            aSitem = aValue
        Else
            Throw New System.ArgumentException("Parameter """ & aParam & """ is invalid.", "aParameter")
        End If
    End Sub

    Public Sub InitValResult()
        Dim qInitValResult As Microsoft.Office.Interop.Access.Dao.QueryDef = Nothing
        Try
            qInitValResult = m_DB.QueryDefs("Del_ValResult")
            MyGlobals.ReplaceParameterQuery(qInitValResult, g_TodoRS)
            Call qInitValResult.Execute()
        Finally
            If qInitValResult IsNot Nothing Then qInitValResult.Close()
        End Try
    End Sub

    Public Sub Message_Insert()
        Dim colRecord As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

        Try
            colRecord = m_DB.OpenRecordset("ValResult", Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenTable)

            colRecord.AddNew()

            MyGlobals.RecordCopy(colRecord, g_TodoRS)

            colRecord.Fields("ValGr").Value = "SAP"
            colRecord.Fields("ValRl").Value = "R999"
            colRecord.Fields("MessType").Value = "I"
            colRecord.Fields("txt").Value = get_message("B035")
            colRecord.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)
        Finally
            If colRecord IsNot Nothing Then colRecord.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Resolves operand row aOP of rule aValRl to a value. A numeric Op3 gives that number. An Op3
    ''' naming a query gives 0 for no row, the rounded figure for one row, or the STRANGE_DOUBLE
    ''' marker for several rows. An operand row with an operator is evaluated as a nested formula.
    ''' Leaf values are also written into the operand row's Reslt.
    ''' </summary>
    Private Function GetOperand(ByVal aValRl As String, _
                                ByVal aOP As String) As Object

        Dim Result As Double = 0.0
        Dim lcItclg As String = String.Empty
        Dim lcItem As String = String.Empty
        Dim lcSityp As String = String.Empty
        Dim lcSitem As String = String.Empty

        Dim intCounter1 As Integer
        Dim intCounter2 As Integer
        Dim KonstNumber As Double

        Dim NewRst1 As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim NewRst2 As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

        Try
            ' A clone is searched so that the current row of g_FormelRS, which the calling Formel
            ' writes to afterwards, does not move. Edits through the clone reach the same table
            ' rows.
            NewRst1 = g_FormelRS.Clone()

            Call NewRst1.FindFirst("ValRl = '" & Replace(aValRl, "'", "''") & "' AND Seqnr = '" & Replace(aOP, "'", "''") & "'")
            ' An empty or blank Opert marks a leaf. Otherwise control skips to the nested Formel
            ' call below.
            If String.IsNullOrEmpty(MyGlobals.GetString(NewRst1.Fields("Opert")).Trim) Then

                g_SQL = MyGlobals.GetString(NewRst1.Fields("Op3")).TrimEnd

                ' The number is parsed in invariant culture with the Float style: "12.5" gives
                ' 12.5 and "-3e2" gives -300. "12,5" does not parse, so it is taken as a query
                ' name.
                If Double.TryParse(g_SQL, NumberStyles.Float, CultureInfo.InvariantCulture, KonstNumber) Then
                    Result = KonstNumber
                    NewRst1.Edit()
                    MyGlobals.SetString(NewRst1.Fields("Reslt"), g_SQL)
                    Call NewRst1.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)
                    ' Exit Try runs the Finally, closing the clone and any query result, and
                    ' continues at the final Return with Result.
                    Exit Try
                Else
                    Dim operandQuery As Microsoft.Office.Interop.Access.Dao.QueryDef = m_DB.QueryDefs(g_SQL)
                    MyGlobals.ReplaceParameterQuery(operandQuery, g_TodoRS)
                    Dim strParameterName As String
                    Dim strParameterValue As String

                    lcItclg = "IC"

                    operandQuery.Parameters("PItclg").Value = lcItclg

                    lcSityp = "1"
                    Dim strFieldName As String
                    Dim strFieldValue As String
                    ' Pairs whose ParamN is null or blank are skipped, so gaps are allowed: Param1
                    ' and Param3 filled with Param2 empty works.
                    For intCounter1 = 1 To 10
                        strFieldName = "Param" & intCounter1.ToString(CultureInfo.InvariantCulture)
                        strFieldValue = "Value" & intCounter1.ToString(CultureInfo.InvariantCulture)

                        If MyGlobals.IsDBNull(NewRst1.Fields(strFieldName)) Then
                            strParameterName = String.Empty
                        Else
                            strParameterName = MyGlobals.GetString(NewRst1.Fields(strFieldName)).Trim
                        End If

                        If Not String.IsNullOrEmpty(strParameterName) Then
                            strParameterValue = MyGlobals.GetString(NewRst1.Fields(strFieldValue)).Trim
                            operandQuery.Parameters(strParameterName).Value = strParameterValue

                            Call GetParameterForFactor(strParameterName, strParameterValue, lcItclg, lcItem, lcSityp, lcSitem)
                        End If
                    Next intCounter1
                    NewRst2 = operandQuery.OpenRecordset

                    ' Rows are counted by walking to EOF rather than trusting RecordCount, which
                    ' DAO only makes complete once every row has been visited.
                    intCounter2 = 0
                    Do While Not NewRst2.EOF
                        intCounter2 = intCounter2 + 1
                        Call NewRst2.MoveNext()
                    Loop
                    Select Case intCounter2
                        ' With no row the operand is 0 and Reslt becomes "0".
                        Case 0   'OK, nachsehen
                            Result = 0.0
                            NewRst1.Edit()
                            MyGlobals.SetString(NewRst1.Fields("Reslt"), Result.ToString(System.Globalization.CultureInfo.InvariantCulture))
                            Call NewRst1.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)
                            Exit Try
                        Case 1
                            'OK, nachsehen

                            Call NewRst2.MoveFirst()
                            If MyGlobals.IsDBNull(NewRst2.Fields("HW")) Then
                                Result = 0
                            Else
                                ' HW is taken as it is. With HB = 1, HW1 is added as well, and a
                                ' null in either field counts as 0.
                                Result = MyGlobals.GetDouble(NewRst2.Fields("HW"))
                            End If
                            If MyGlobals.GetInt32(g_TodoRS.Fields("HB")) = 1 Then
                                If Not MyGlobals.IsDBNull(NewRst2.Fields("HW1")) Then
                                    Result = Result + MyGlobals.GetDouble(NewRst2.Fields("HW1"))
                                End If
                            End If

                            ' Rounds to two decimals, half away from zero, as Truncate does:
                            ' -3.456 becomes -345.6 with fraction -0.6, so -346 and -3.46; 12.504
                            ' becomes 1250.4, so 1250 and 12.5.
                            Result = Result * 100

                            KonstNumber = Result - Math.Truncate(Result)

                            If KonstNumber >= 0.5 Then
                                Result = Math.Truncate(Result) + 1
                            ElseIf KonstNumber <= -0.5 Then
                                Result = Math.Truncate(Result) - 1
                            Else
                                Result = Math.Truncate(Result)
                            End If

                            Result = Result / 100

                            NewRst1.Edit()
                            MyGlobals.SetString(NewRst1.Fields("Reslt"), Result.ToString(System.Globalization.CultureInfo.InvariantCulture))
                            Call NewRst1.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)
                            Exit Try
                        ' With two or more rows, the first such operand goes to m_RecordSet1, the
                        ' next to m_RecordSet2, and then back again. g_FlagDyn is never reset
                        ' between rules, so the pairing holds only while multi-row operands come
                        ' in twos, one pair per comparison. Nothing is written to Reslt here.
                        Case Else
                            If String.IsNullOrEmpty(g_FlagDyn) Then
                                m_RecordSet1 = NewRst2.Clone
                                g_FlagDyn = "*"
                            Else
                                m_RecordSet2 = NewRst2.Clone
                                g_FlagDyn = String.Empty
                            End If
                            Result = STRANGE_DOUBLE
                            Exit Try
                    End Select
                End If
            End If
            ' Formel moves g_FormelRS to the operand's row, so the calling formula's row is found
            ' again before Formel writes its result there.
            Dim strSeqnr As String = MyGlobals.GetString(g_FormelRS.Fields("Seqnr"))
            ' Each level of nesting adds one GetOperand and Formel pair to the call stack. The
            ' nested result, whether Boolean, Double or Nothing, is passed up unchanged.
            Dim Operand As Object = Formel(aValRl, aOP)
            Call g_FormelRS.FindFirst("Seqnr = '" & Replace(strSeqnr, "'", "''") & "'")
            Return Operand

        Finally
            If NewRst1 IsNot Nothing Then NewRst1.Close()
            If NewRst2 IsNot Nothing Then NewRst2.Close()
        End Try

        Return Result

    End Function

    Public Sub Put_Val_Erg()

        Dim strErrorText As String

        Dim R3Messag As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim colRecord As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim msgtype As Char
        Dim seqnr As Integer

        Dim qTodo As Microsoft.Office.Interop.Access.Dao.QueryDef = m_DB.QueryDefs("Val_Error_Delete")
        MyGlobals.ReplaceParameterQuery(qTodo, g_TodoRS)
        Call qTodo.Execute()

        colRecord = m_DB.OpenRecordset("Val_Error", Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenTable)

        qTodo = m_DB.QueryDefs("ValResult_Select2")
        MyGlobals.ReplaceParameterQuery(qTodo, g_TodoRS)
        R3Messag = qTodo.OpenRecordset()

        ' seqnr numbers the copied rows 1, 2, … for this call. On an empty result it stays 0, but
        ' the loop does not run.
        If R3Messag.RecordCount > 0 Then
            Call R3Messag.MoveFirst()

            seqnr = 1
        End If

        ' The inserts share one transaction. An exception rolls them back and is not rethrown, so
        ' the state row below is still written, with the counters as they stood when the failure
        ' occurred.
        CSingleton.Instance.DBEngine.BeginTrans()
        Try
            'Ausgabe der roten Ergebniszeilen
            Do While Not R3Messag.EOF
                msgtype = "E"c
                ' Only the first character of MessType counts, so "W" and "Warn" are both
                ' warnings, and an empty type defaults to "E". Rows with "I" or any other type are
                ' copied but counted as neither errors nor warnings.
                If Not String.IsNullOrEmpty(MyGlobals.GetString(R3Messag.Fields("MessType"))) Then
                    msgtype = MyGlobals.GetString(R3Messag.Fields("MessType"))(0)
                End If
                strErrorText = MyGlobals.GetString(R3Messag.Fields("txt"))
                ' Without a text the row is described as group and rule, for example "SAP / R3".
                If String.IsNullOrEmpty(strErrorText) Then
                    strErrorText = MyGlobals.GetString(R3Messag.Fields("ValGr")) & " / " & MyGlobals.GetString(R3Messag.Fields("ValRl"))
                End If

                Select Case msgtype
                    Case "E"c
                        g_NumError = g_NumError + 1
                    Case "W"c
                        g_NumWarning = g_NumWarning + 1
                End Select

                Call colRecord.AddNew()

                MyGlobals.RecordCopy(colRecord, g_TodoRS)

                MyGlobals.SetString(colRecord.Fields("Seqnr"), seqnr.ToString(CultureInfo.InvariantCulture))
                MyGlobals.SetString(colRecord.Fields("MessType"), msgtype.ToString)
                MyGlobals.SetString(colRecord.Fields("txt"), strErrorText)

                Call colRecord.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)

                seqnr = seqnr + 1
                Call R3Messag.MoveNext()
            Loop
            CSingleton.Instance.DBEngine.CommitTrans(0)
        Catch ex As Exception
            CSingleton.Instance.DBEngine.Rollback()
        End Try
        colRecord.Close()
        R3Messag.Close()

        qTodo = m_DB.QueryDefs("Val_State_Select")
        MyGlobals.ReplaceParameterQuery(qTodo, g_TodoRS)
        R3Messag = qTodo.OpenRecordset()

        Dim ValDate As DateTime
        ValDate = DateTime.Now

        If R3Messag.RecordCount = 0 Then
            R3Messag.AddNew()
            MyGlobals.RecordCopy(R3Messag, g_TodoRS)

            MyGlobals.SetString(R3Messag.Fields("Date"), String.Format("{0:dd.MM.yyyy}", ValDate))
            MyGlobals.SetString(R3Messag.Fields("Time"), String.Format("{0:HH:mm:ss}", ValDate))
            MyGlobals.SetDouble(R3Messag.Fields("NumError"), g_NumError)
            MyGlobals.SetDouble(R3Messag.Fields("NumWarning"), g_NumWarning)

            Call R3Messag.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)
        Else
            R3Messag.Edit()
            MyGlobals.SetString(R3Messag.Fields("Date"), String.Format("{0:dd.MM.yyyy}", ValDate))
            MyGlobals.SetString(R3Messag.Fields("Time"), String.Format("{0:HH:mm:ss}", ValDate))
            MyGlobals.SetDouble(R3Messag.Fields("NumError"), g_NumError)
            MyGlobals.SetDouble(R3Messag.Fields("NumWarning"), g_NumWarning)

            Call R3Messag.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)
        End If
        R3Messag.Close()

        g_NumError = 0
        g_NumWarning = 0

    End Sub

    ''' <summary>
    ''' Returns the opposite comparison when aResult is the Boolean False: "&gt;" becomes "&lt;=",
    ''' "=" becomes "&lt;&gt;", "&lt;=" becomes "&gt;". For True, Nothing, a Double or any
    ''' non-comparison operator, aOP is returned unchanged. Operators must match exactly.
    ''' </summary>
    Public Function Search_NegOp(ByVal aOP As String, _
                                 ByVal aResult As Object) As String

        Dim strNew As String

        strNew = aOP

        If TypeOf aResult Is Boolean AndAlso Not CBool(aResult) Then

            If String.Compare(aOP, "=", StringComparison.InvariantCulture) = 0 Then
                strNew = "<>"
            ElseIf String.Compare(aOP, "<>", StringComparison.InvariantCulture) = 0 Then
                strNew = "="
            ElseIf String.Compare(aOP, ">", StringComparison.InvariantCulture) = 0 Then
                strNew = "<="
            ElseIf String.Compare(aOP, ">=", StringComparison.InvariantCulture) = 0 Then
                strNew = "<"
            ElseIf String.Compare(aOP, "<", StringComparison.InvariantCulture) = 0 Then
                strNew = ">="
            ElseIf String.Compare(aOP, "<=", StringComparison.InvariantCulture) = 0 Then
                strNew = ">"
            End If
        End If
        Return strNew
    End Function

    ''' <summary>
    ''' True only when both sides have a value and the values agree. A missing side gives False,
    ''' never Nothing, unlike V_And and V_Or.
    ''' </summary>
    Public Function V_Aeqv(ByVal aOp1 As Boolean?, _
                           ByVal aOp2 As Boolean?) As Boolean

        If aOp1.HasValue AndAlso aOp2.HasValue Then
            Return aOp1.Value = aOp2.Value
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Both True gives True and both Nothing gives Nothing. Every other case, including one Nothing
    ''' with one True, gives False. Called from Formel it always receives two values.
    ''' </summary>
    Public Function V_And(ByVal aOp1 As Boolean?, _
                          ByVal aOp2 As Boolean?) As Boolean?
        If aOp1 IsNot Nothing AndAlso aOp2 IsNot Nothing AndAlso aOp1.Value AndAlso aOp2.Value Then
            Return True
        ElseIf aOp1 Is Nothing AndAlso aOp2 Is Nothing Then
            Return Nothing
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The quotient is rounded by Truncate: 10 / 4 gives 2.5, and 1 / 8 = 0.125 gives 0.13. 0 / 0
    ''' gives Nothing. Any other value over zero throws error code 360, which validate reports
    ''' through message 0350.
    ''' </summary>
    Public Function V_Div(ByVal aValue1 As Double, _
                          ByVal aValue2 As Double) As Double?
        ' Korrektes Ergebnis ermöglichen
        Dim Result As Double?

        If aValue2 <> 0 Then
            Result = aValue1 / aValue2
            Result = Truncate(Result.Value)
        Else
            If aValue1 = 0 Then
                Result = Nothing
            Else
                Throw New CSAPConsAccessException() With {.ErrorCode = 360}
            End If
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Unequal values give False, two zeros give Nothing, and any other equal pair gives True, so 0
    ''' = 0 never counts as satisfied. The comparison is exact, with no tolerance.
    ''' </summary>
    Public Function V_Equal(ByVal aValue1 As Double, _
                            ByVal aValue2 As Double) As Boolean?

        If aValue1 <> aValue2 Then
            Return False
        ElseIf aValue1 = 0 AndAlso aValue2 = 0 Then
            Return Nothing
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Compares every row of m_RecordSet1 with every row of m_RecordSet2. Only pairs whose
    ''' g_CompFields values match as exact, case-sensitive text are compared on HW, with null read
    ''' as 0. Each unequal pair is logged in ValSet_Result with group, rule and both values. The
    ''' return value is the outcome of the last compared pair, or Nothing when no pair matched.
    ''' </summary>
    Public Function V_Equal_Dyn(ByRef aValRl As String) As Boolean?

        Dim ReturnValue As Boolean? = Nothing
        Dim RstResult As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

        RstResult = m_DB.OpenRecordset("ValSet_Result")

        Try
            CompareDynasetFields()
            Call m_RecordSet1.MoveFirst()

            Do Until m_RecordSet1.EOF
                Call m_RecordSet2.MoveFirst()

                Do Until m_RecordSet2.EOF

                    ' keysMatch starts True here and is cleared on a key mismatch. The other _Dyn
                    ' methods use the opposite sense to the same effect.
                    Dim keysMatch As Boolean = True
                    Dim i As Integer = 1

                    Do While Not String.IsNullOrEmpty(g_CompFields(i))
                        If String.Compare(MyGlobals.GetString(m_RecordSet1.Fields(g_CompFields(i))), MyGlobals.GetString(m_RecordSet2.Fields(g_CompFields(i))), StringComparison.InvariantCulture) <> 0 Then
                            keysMatch = False
                            Exit Do
                        End If
                        i = i + 1
                    Loop

                    If keysMatch = False Then
                        GoTo WeiterNextNext
                    End If

                    If MyGlobals.IsDBNull(m_RecordSet1.Fields("HW")) Then
                        g_ValDyn1LC = 0
                    Else
                        g_ValDyn1LC = MyGlobals.GetDouble(m_RecordSet1.Fields("HW"))
                    End If
                    If MyGlobals.IsDBNull(m_RecordSet2.Fields("HW")) Then
                        g_ValDyn2LC = 0
                    Else
                        g_ValDyn2LC = MyGlobals.GetDouble(m_RecordSet2.Fields("HW"))
                    End If

                    ' Example: rows (A, 5), (B, 7) against (B, 7), (A, 6). A is compared with A,
                    ' so 5 against 6 is logged and the result is False. Then B with B gives True,
                    ' so True is returned while the mismatch stays recorded.
                    If g_ValDyn1LC = g_ValDyn2LC Then
                        ' Gleich, auch bei Null
                        ReturnValue = True
                    Else

                        ReturnValue = False

                        Call RstResult.AddNew()

                        MyGlobals.RecordCopy(RstResult, g_TodoRS)

                        MyGlobals.SetString(RstResult.Fields("ValGr"), g_ValGroup)
                        MyGlobals.SetString(RstResult.Fields("ValRl"), aValRl)
                        MyGlobals.SetDouble(RstResult.Fields("Result1"), g_ValDyn1LC)
                        MyGlobals.SetDouble(RstResult.Fields("Result2"), g_ValDyn2LC)

                        Call RstResult.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)

                    End If
WeiterNextNext:
                    Call m_RecordSet2.MoveNext()
                Loop

                Call m_RecordSet1.MoveNext()
            Loop
        Finally
            If RstResult IsNot Nothing Then RstResult.Close()
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Two zeros give Nothing before any comparison, so (0, 0) is neither True nor False. The ByRef
    ''' arguments are only read.
    ''' </summary>
    Public Function V_Greater(ByRef aValue1 As Double, _
                              ByRef aValue2 As Double) As Boolean?

        If aValue1 = 0 AndAlso aValue2 = 0 Then
            Return Nothing
        ElseIf aValue1 <= aValue2 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same pairing as V_Equal_Dyn, but it logs every key-matched pair whose first HW is not
    ''' greater than the second. The result starts as a plain False, so when no pair matches it
    ''' returns False rather than Nothing.
    ''' </summary>
    Public Function V_Greater_Dyn(ByVal aValRl As String) As Boolean?

        Dim ReturnValue As Boolean = False
        Dim rstResult As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        rstResult = m_DB.OpenRecordset("ValSet_Result")

        Try
            CompareDynasetFields()

            m_RecordSet1.MoveFirst()

            Do Until m_RecordSet1.EOF

                m_RecordSet2.MoveFirst()

                Do Until m_RecordSet2.EOF
                    Dim keysDiffer As Boolean = False
                    Dim i As Integer = 1

                    Do While g_CompFields(i) <> String.Empty

                        If String.Compare(MyGlobals.GetString(m_RecordSet1.Fields(g_CompFields(i))), MyGlobals.GetString(m_RecordSet2.Fields(g_CompFields(i))), StringComparison.InvariantCulture) <> 0 Then
                            keysDiffer = True
                            Exit Do
                        End If

                        i = i + 1
                    Loop

                    If keysDiffer Then
                        GoTo WeiterNextNext
                    End If

                    If MyGlobals.IsDBNull(m_RecordSet1.Fields("HW")) Then
                        g_ValDyn1LC = 0
                    Else
                        g_ValDyn1LC = MyGlobals.GetDouble(m_RecordSet1.Fields("HW"))
                    End If
                    If MyGlobals.IsDBNull(m_RecordSet2.Fields("HW")) Then
                        g_ValDyn2LC = 0
                    Else
                        g_ValDyn2LC = MyGlobals.GetDouble(m_RecordSet2.Fields("HW"))
                    End If

                    If g_ValDyn1LC > g_ValDyn2LC Then
                        ReturnValue = True
                    Else

                        ReturnValue = False

                        rstResult.AddNew()

                        MyGlobals.RecordCopy(rstResult, g_TodoRS)

                        MyGlobals.SetString(rstResult.Fields("ValGr"), g_ValGroup)
                        MyGlobals.SetString(rstResult.Fields("ValRl"), aValRl)
                        MyGlobals.SetDouble(rstResult.Fields("Result1"), g_ValDyn1LC)
                        MyGlobals.SetDouble(rstResult.Fields("Result2"), g_ValDyn2LC)

                        rstResult.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)

                    End If 'Richtig

WeiterNextNext:
                    Call m_RecordSet2.MoveNext()
                Loop
                Call m_RecordSet1.MoveNext()
            Loop
        Finally
            If rstResult IsNot Nothing Then rstResult.Close()
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Checks below first, so (-1, 0) gives False, (0, 0) gives Nothing, and (0, -1) gives True.
    ''' </summary>
    Public Function V_GreaterEqual(ByVal aValue1 As Double, _
                                   ByVal aValue2 As Double) As Boolean?
        If aValue1 < aValue2 Then
            Return False
        ElseIf aValue1 = 0 AndAlso aValue2 = 0 Then
            Return Nothing
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Logs every key-matched pair whose first HW is less than the second. Returns the last pair's
    ''' outcome, or Nothing when no pair matched.
    ''' </summary>
    Public Function V_GreaterEqual_Dyn(ByVal aValRl As String) As Boolean?

        Dim ReturnValue As Boolean? = Nothing
        Dim rstResult As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

        rstResult = m_DB.OpenRecordset("ValSet_Result")

        Try
            CompareDynasetFields()

            Call m_RecordSet1.MoveFirst()

            Do Until m_RecordSet1.EOF

                Call m_RecordSet2.MoveFirst()

                Do Until m_RecordSet2.EOF

                    Dim keysDiffer As Boolean = False
                    Dim i As Integer = 1

                    Do While Not String.IsNullOrEmpty(g_CompFields(i))

                        If String.Compare(MyGlobals.GetString(m_RecordSet1.Fields(g_CompFields(i))), MyGlobals.GetString(m_RecordSet2.Fields(g_CompFields(i))), StringComparison.InvariantCulture) <> 0 Then
                            keysDiffer = True
                            Exit Do
                        End If
                        i = i + 1
                    Loop

                    If keysDiffer Then
                        GoTo WeiterNextNext
                    End If

                    If MyGlobals.IsDBNull(m_RecordSet1.Fields("HW")) Then
                        g_ValDyn1LC = 0
                    Else
                        g_ValDyn1LC = MyGlobals.GetDouble(m_RecordSet1.Fields("HW"))
                    End If
                    If MyGlobals.IsDBNull(m_RecordSet2.Fields("HW")) Then
                        g_ValDyn2LC = 0
                    Else
                        g_ValDyn2LC = MyGlobals.GetDouble(m_RecordSet2.Fields("HW"))
                    End If

                    If g_ValDyn1LC >= g_ValDyn2LC Then
                        ReturnValue = True
                    Else

                        ReturnValue = False

                        Call rstResult.AddNew()

                        MyGlobals.RecordCopy(rstResult, g_TodoRS)

                        MyGlobals.SetString(rstResult.Fields("ValGr"), g_ValGroup)
                        MyGlobals.SetString(rstResult.Fields("ValRl"), aValRl)
                        MyGlobals.SetDouble(rstResult.Fields("Result1"), g_ValDyn1LC)
                        MyGlobals.SetDouble(rstResult.Fields("Result2"), g_ValDyn2LC)

                        Call rstResult.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)

                    End If 'Richtig

WeiterNextNext:
                    Call m_RecordSet2.MoveNext()
                Loop
                Call m_RecordSet1.MoveNext()
            Loop
        Finally
            If rstResult IsNot Nothing Then rstResult.Close()
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Material implication that requires both values: (True, False) gives False, (False, anything
    ''' with a value) gives True, and a missing side gives False.
    ''' </summary>
    Public Function V_Impl(ByVal aValue1 As Boolean?, _
                           ByVal aValue2 As Boolean?) As Boolean

        Return aValue1.HasValue AndAlso aValue2.HasValue AndAlso (Not aValue1.Value OrElse aValue2.Value)
    End Function

    ''' <summary>
    ''' Two zeros give Nothing. Otherwise the result is True only when the first value is strictly
    ''' smaller, so (-2, 0) is True and (3, 3) is False.
    ''' </summary>
    Public Function V_Lower(ByVal aValue1 As Double, _
                            ByVal aValue2 As Double) As Boolean?

        If aValue1 = 0 AndAlso aValue2 = 0 Then
            Return Nothing
        ElseIf aValue1 >= aValue2 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Logs every key-matched pair whose first HW is not smaller than the second. Returns the last
    ''' pair's outcome, or Nothing when no pair matched.
    ''' </summary>
    Public Function V_Lower_Dyn(ByVal aValRl As String) As Boolean?

        Dim ReturnValue As Boolean? = Nothing
        Dim rstResult As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

        rstResult = m_DB.OpenRecordset("ValSet_Result")

        Try
            CompareDynasetFields()
            Call m_RecordSet1.MoveFirst()
            Do Until m_RecordSet1.EOF
                Call m_RecordSet2.MoveFirst()
                Do Until m_RecordSet2.EOF

                    Dim keysDiffer As Boolean = False
                    Dim i As Integer = 1

                    Do While Not String.IsNullOrEmpty(g_CompFields(i))
                        If String.Compare(MyGlobals.GetString(m_RecordSet1.Fields(g_CompFields(i))), MyGlobals.GetString(m_RecordSet2.Fields(g_CompFields(i))), StringComparison.InvariantCulture) <> 0 Then
                            keysDiffer = True
                            Exit Do
                        End If
                        i = i + 1
                    Loop

                    If keysDiffer Then
                        GoTo WeiterNextNext
                    End If
                    If MyGlobals.IsDBNull(m_RecordSet1.Fields("HW")) Then
                        g_ValDyn1LC = 0
                    Else
                        g_ValDyn1LC = MyGlobals.GetDouble(m_RecordSet1.Fields("HW"))
                    End If
                    If MyGlobals.IsDBNull(m_RecordSet2.Fields("HW")) Then
                        g_ValDyn2LC = 0
                    Else
                        g_ValDyn2LC = MyGlobals.GetDouble(m_RecordSet2.Fields("HW"))
                    End If

                    If g_ValDyn1LC < g_ValDyn2LC Then
                        ReturnValue = True
                    Else

                        ReturnValue = False

                        Call rstResult.AddNew()
                        MyGlobals.RecordCopy(rstResult, g_TodoRS)

                        MyGlobals.SetString(rstResult.Fields("ValGr"), g_ValGroup)
                        MyGlobals.SetString(rstResult.Fields("ValRl"), aValRl)
                        MyGlobals.SetDouble(rstResult.Fields("Result1"), g_ValDyn1LC)
                        MyGlobals.SetDouble(rstResult.Fields("Result2"), g_ValDyn2LC)

                        Call rstResult.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)
                    End If 'Richtig

WeiterNextNext:

                    Call m_RecordSet2.MoveNext()
                Loop
                Call m_RecordSet1.MoveNext()
            Loop
        Finally
            If rstResult IsNot Nothing Then rstResult.Close()
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Checks above first, so (1, 0) gives False, (0, 0) gives Nothing, and (0, 1) gives True.
    ''' </summary>
    Public Function V_LowerEqual(ByVal aValue1 As Double, _
                                 ByVal aValue2 As Double) As Boolean?

        If aValue1 > aValue2 Then
            Return False
        ElseIf aValue1 = 0 AndAlso aValue2 = 0 Then
            Return Nothing
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Logs every key-matched pair whose first HW exceeds the second. It assigns the field values
    ''' directly rather than through MyGlobals.SetString and SetDouble.
    ''' </summary>
    Public Function V_LowerEqual_Dyn(ByVal aValRl As String) As Boolean?

        'Für die Wertfelder
        Dim ReturnValue As Boolean? = Nothing
        Dim rstResult As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

        rstResult = m_DB.OpenRecordset("ValSet_Result")

        Try

            CompareDynasetFields()

            Call m_RecordSet1.MoveFirst()

            Do Until m_RecordSet1.EOF

                Call m_RecordSet2.MoveFirst()

                Do Until m_RecordSet2.EOF

                    Dim keysDiffer As Boolean = False
                    Dim i As Integer = 1

                    Do While Not String.IsNullOrEmpty(g_CompFields(i))
                        If String.Compare(MyGlobals.GetString(m_RecordSet1.Fields(g_CompFields(i))), MyGlobals.GetString(m_RecordSet2.Fields(g_CompFields(i))), StringComparison.InvariantCulture) <> 0 Then
                            keysDiffer = True
                            Exit Do
                        End If
                        i = i + 1
                    Loop

                    If keysDiffer Then
                        GoTo WeiterNextNext
                    End If

                    If MyGlobals.IsDBNull(m_RecordSet1.Fields("HW")) Then
                        g_ValDyn1LC = 0
                    Else
                        g_ValDyn1LC = MyGlobals.GetDouble(m_RecordSet1.Fields("HW"))
                    End If
                    If MyGlobals.IsDBNull(m_RecordSet2.Fields("HW")) Then
                        g_ValDyn2LC = 0
                    Else
                        g_ValDyn2LC = MyGlobals.GetDouble(m_RecordSet2.Fields("HW"))
                    End If

                    If g_ValDyn1LC <= g_ValDyn2LC Then
                        ReturnValue = True
                    Else
                        ReturnValue = False

                        Call rstResult.AddNew()
                        MyGlobals.RecordCopy(rstResult, g_TodoRS)

                        rstResult.Fields("ValGr").Value = g_ValGroup
                        rstResult.Fields("ValRl").Value = aValRl
                        rstResult.Fields("Result1").Value = g_ValDyn1LC
                        rstResult.Fields("Result2").Value = g_ValDyn2LC

                        Call rstResult.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)
                    End If 'Richtig

WeiterNextNext:

                    Call m_RecordSet2.MoveNext()
                Loop
                Call m_RecordSet1.MoveNext()
            Loop
        Finally
            If rstResult IsNot Nothing Then rstResult.Close()
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' The difference is rounded to two decimals by Truncate: 5 - 1.125 = 3.875 gives 3.88.
    ''' </summary>
    Public Function V_Minus(ByVal aValue1 As Double, _
                            ByVal aValue2 As Double) As Double

        Dim Result As Double = aValue1 - aValue2

        Result = Truncate(Result)

        Return Result
    End Function

    ''' <summary>
    ''' The product is rounded to two decimals by Truncate: 0.5 * 0.25 = 0.125 gives 0.13.
    ''' </summary>
    Public Function V_Mul(ByVal aValue1 As Double, _
                           ByVal aValue2 As Double) As Double

        Dim Result As Double = aValue1 * aValue2

        Result = Truncate(Result)

        Return Result
    End Function

    ''' <summary>
    ''' Rounds to two decimals, half away from zero, rather than cutting digits off: 1.125 gives
    ''' 1.13, -1.125 gives -1.13, and 1.124 gives 1.12. Inputs that binary floating point cannot
    ''' hold exactly may land just below the half and round down.
    ''' </summary>
    Private Function Truncate(ByVal aValue As Double) As Double

        Dim Result As Double

        Result = aValue * 100.0

        Dim KonstNumber As Double
        KonstNumber = Result - Math.Truncate(Result)

        If KonstNumber >= 0.5 Then
            Result = Math.Truncate(Result) + 1.0
        ElseIf KonstNumber <= -0.5 Then
            Result = Math.Truncate(Result) - 1.0
        Else
            Result = Math.Truncate(Result)
        End If

        Result = Result / 100.0

        Return Result
    End Function

    ''' <summary>
    ''' Negates a value and keeps Nothing as Nothing. Formel never passes Nothing, because it turns
    ''' an unresolved operand into False first.
    ''' </summary>
    Public Function V_Not(ByVal aValue As Boolean?) As Boolean?

        If aValue IsNot Nothing Then
            Return Not aValue.Value
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Two zeros give Nothing. Any other equal pair gives False and any unequal pair gives True.
    ''' </summary>
    Public Function V_NotEqual(ByVal aValue1 As Double, _
                                      ByVal aValue2 As Double) As Boolean?

        If aValue1 = 0 AndAlso aValue2 = 0 Then
            Return Nothing
        ElseIf aValue1 = aValue2 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Logs every key-matched pair whose HW values are equal. Returns the last pair's outcome, or
    ''' Nothing when no pair matched.
    ''' </summary>
    Public Function V_NotEqual_Dyn(ByVal aValRl As String) As Boolean?

        Dim ReturnValue As Boolean? = Nothing
        Dim i As Integer
        Dim rstResult As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

        rstResult = m_DB.OpenRecordset("ValSet_Result")

        Try
            CompareDynasetFields()

            Call m_RecordSet1.MoveFirst()

            Do Until m_RecordSet1.EOF

                Call m_RecordSet2.MoveFirst()

                Do Until m_RecordSet2.EOF

                    Dim keysDiffer As Boolean = False

                    i = 1
                    Do While Not String.IsNullOrEmpty(g_CompFields(i))
                        If String.Compare(MyGlobals.GetString(m_RecordSet1.Fields(g_CompFields(i))), MyGlobals.GetString(m_RecordSet2.Fields(g_CompFields(i))), StringComparison.InvariantCulture) <> 0 Then
                            keysDiffer = True
                            Exit Do
                        End If
                        i = i + 1
                    Loop

                    If keysDiffer Then
                        GoTo WeiterNextNext
                    End If

                    If MyGlobals.IsDBNull(m_RecordSet1.Fields("HW")) Then
                        g_ValDyn1LC = 0
                    Else
                        g_ValDyn1LC = MyGlobals.GetDouble(m_RecordSet1.Fields("HW"))
                    End If
                    If MyGlobals.IsDBNull(m_RecordSet2.Fields("HW")) Then
                        g_ValDyn2LC = 0
                    Else
                        g_ValDyn2LC = MyGlobals.GetDouble(m_RecordSet2.Fields("HW"))
                    End If

                    If g_ValDyn1LC <> g_ValDyn2LC Then
                        ReturnValue = True
                    Else

                        ReturnValue = False

                        Call rstResult.AddNew()
                        MyGlobals.RecordCopy(rstResult, g_TodoRS)

                        MyGlobals.SetString(rstResult.Fields("ValGr"), g_ValGroup)
                        MyGlobals.SetString(rstResult.Fields("ValRl"), aValRl)
                        MyGlobals.SetDouble(rstResult.Fields("Result1"), g_ValDyn1LC)
                        MyGlobals.SetDouble(rstResult.Fields("Result2"), g_ValDyn2LC)

                        Call rstResult.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)
                    End If 'Richtig

WeiterNextNext:

                    Call m_RecordSet2.MoveNext()
                Loop
                Call m_RecordSet1.MoveNext()
            Loop
        Finally
            If rstResult IsNot Nothing Then rstResult.Close()
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Any True gives True even when the other side is Nothing. Both Nothing gives Nothing, and
    ''' every remaining case gives False.
    ''' </summary>
    Public Function V_Or(ByVal aValue1 As Boolean?, _
                                ByVal aValue2 As Boolean?) As Boolean?

        If (aValue1 IsNot Nothing AndAlso aValue1.Value) OrElse (aValue2 IsNot Nothing AndAlso aValue2.Value) Then
            Return True
        ElseIf aValue1 Is Nothing AndAlso aValue2 Is Nothing Then
            Return Nothing
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The sum is rounded to two decimals by Truncate: 1.5 + 2.625 gives 4.13.
    ''' </summary>
    Public Function V_Plus(ByVal aValue1 As Double, _
                           ByVal aValue2 As Double) As Double

        Dim Result As Double = aValue1 + aValue2

        Result = Truncate(Result)

        Return Result
    End Function

    Public Sub Valid_GoOn()
        Dim rstTodo1 As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim newRules As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

        Try

            Dim qTodo As Microsoft.Office.Interop.Access.Dao.QueryDef = m_DB.QueryDefs("ValGrp_Perid")
            MyGlobals.ReplaceParameterQuery(qTodo, g_TodoRS)

            rstTodo1 = qTodo.OpenRecordset

            ' Without a group row it throws ERR_VALIDATION with message 0361 and the row's Bunit.
            ' validate reports this as an error and skips Put_Val_Erg for the row, while findings
            ' already written to ValResult remain.
            If rstTodo1.RecordCount <= 0 Then
                Throw New CSAPConsAccessException() With {.ErrorCode = ERR_VALIDATION, .MessageID = "0361", .Parameter = MyGlobals.GetString(g_TodoRS.Fields("Bunit"))}
            Else
                ' An empty Valg1 leaves through the Finally without evaluating any rule and
                ' without setting g_FlagNoRules.
                If String.IsNullOrEmpty(MyGlobals.GetString(rstTodo1.Fields("Valg1"))) Then Exit Try
                g_ValGroup = MyGlobals.GetString(rstTodo1.Fields("Valg1")).Trim()
            End If

            Dim getRules As Microsoft.Office.Interop.Access.Dao._QueryDef = m_DB.QueryDefs("ValGrp_Rl_Select")
            getRules.Parameters("PValGr").Value = g_ValGroup
            newRules = getRules.OpenRecordset(Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenDynaset)

            g_FormelQuery = m_DB.QueryDefs("ValRl_Select")

            ' For group "9" without rules, ValResult is cleared again, which removes the
            ' CheckBreakdown and Check_T868 findings so that Put_Val_Erg copies none. Other groups
            ' without rules only get the flag.
            If newRules.RecordCount = 0 Then
                If g_ValGroup = "9" Then
                    g_FlagNoRules = "9"
                    Call InitValResult()
                Else
                    g_FlagNoRules = "X"
                End If
            Else
                newRules.MoveFirst()
                ' NoMatch is False after MoveFirst. FindNext then jumps to the next row whose
                ' ValRl differs, so the loop ends when no such row follows. A rule whose rows
                ' reappear after another rule's rows is evaluated again.
                Do While Not newRules.NoMatch
                    Dim strAktValRl As String = newRules.Fields("ValRl").Value.ToString

                    ' Reset so that Formel's first call takes the first formula row of this rule
                    ' as the root, without searching.
                    g_FlagFirstFormRow = ""
                    g_FlagNewFormular = ""

                    g_FormelQuery.Parameters("PValRl").Value = strAktValRl

                    g_FormelRS = g_FormelQuery.OpenRecordset(Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenDynaset)

                    Dim strSeqnr As String = g_FormelRS.Fields("Seqnr").Value.ToString

                    ' Formula updates of one rule commit together. A failure rolls back only this
                    ' rule and is rethrown, so earlier rules stay committed and later rules are
                    ' skipped. The Finally closes g_FormelRS either way.
                    CSingleton.Instance.DBEngine.BeginTrans()
                    Try
                        Call Formel(strAktValRl, strSeqnr)
                        CSingleton.Instance.DBEngine.CommitTrans(0)
                    Catch ex As Exception
                        CSingleton.Instance.DBEngine.Rollback()
                        Throw
                    Finally
                        g_FormelRS.Close()
                    End Try
                    newRules.FindNext("ValRl <> '" & Replace(strAktValRl, "'", "''") & "'")
                Loop
            End If

        Finally
            If rstTodo1 IsNot Nothing Then rstTodo1.Close()
            If newRules IsNot Nothing Then newRules.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Builds the text of message aMsgNr in the language stored in the System table. It joins the
    ''' message rows in LfdNr order and puts aVar1, aVar2 and aVar3 after the first, second and
    ''' third row, each surrounded by single spaces. Returns an empty string when the message has no
    ''' rows.
    ''' </summary>
    Private Function get_message( _
                      ByVal aMsgNr As String, _
             Optional ByVal aVar1 As String = "", _
             Optional ByVal aVar2 As String = "", _
             Optional ByVal aVar3 As String = "") As String

        ' Static gives one builder per instance, kept between calls and cleared at the start of
        ' each. ToString hands back a separate string.
        Static sb As New System.Text.StringBuilder

        Dim pRS As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim pRS2 As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim qMessages As Microsoft.Office.Interop.Access.Dao.QueryDef = Nothing
        Dim SQL As String
        Dim LfdNr As Integer
        Dim Var As String = String.Empty

        Dim Langu As Char

        Try
            ' Only the first row of System is read, and only the first character of its Langu.
            SQL = "Select [Langu] FROM System;"
            pRS2 = m_DB.OpenRecordset(SQL)

            Langu = MyGlobals.GetChar(pRS2.Fields("Langu"))

            SQL = "PARAMETERS PLangu Text, PMsgNr Text;" & _
                            " SELECT DISTINCTROW Messages.LfdNr, Messages.MsgText" & _
                            " FROM Messages" & _
                            " WHERE ((Messages.Langu=[PLangu]) AND (Messages.MsgNr=[PMsgNr]))" & _
                            " ORDER BY Messages.LfdNr;"

            ' An empty name makes DAO create a temporary QueryDef that is not saved in the
            ' database.
            qMessages = m_DB.CreateQueryDef("", SQL)
            qMessages.Parameters("PLangu").Value = CStr(Langu)
            qMessages.Parameters("PMsgNr").Value = If(aMsgNr, String.Empty)

            pRS = qMessages.OpenRecordset()
            LfdNr = 1
            sb.Clear()

            Do Until pRS.EOF

                ' Buildup Text
                sb.Append(MyGlobals.GetString(pRS.Fields("MsgText")).Trim)

                ' The counter follows row order, not the LfdNr values. Example: rows "Row" and
                ' "failed" with aVar1 "X1" give "Row X1 failed  ", with two trailing spaces
                ' because rows after the third get an empty variable.
                Select Case LfdNr
                    Case 1
                        If String.IsNullOrEmpty(aVar1) Then
                            Var = String.Empty
                        Else
                            Var = aVar1
                        End If
                    Case 2
                        If String.IsNullOrEmpty(aVar2) Then
                            Var = String.Empty
                        Else
                            Var = aVar2
                        End If
                    Case 3
                        If String.IsNullOrEmpty(aVar3) Then
                            Var = String.Empty
                        Else
                            Var = aVar3
                        End If
                    Case Else
                        Var = String.Empty
                End Select

                sb.Append(" ")
                sb.Append(Var)
                sb.Append(" ")

                pRS.MoveNext()
                LfdNr = LfdNr + 1

            Loop
        Finally
            If pRS2 IsNot Nothing Then pRS2.Close()
            If pRS IsNot Nothing Then pRS.Close()
            If qMessages IsNot Nothing Then qMessages.Close()
        End Try
        Return sb.ToString
    End Function


End Class
