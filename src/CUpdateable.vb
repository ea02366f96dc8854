' Checks whether a grid of cells, described by X, Y and fixed characteristic vectors, may be
' updated, and reports each cell that may not as an error message with its row and column. Load
' normalizes and validates the vectors, CopyVectors builds an X dimension, a Y dimension and a
' list of fixed values, and CheckSet flags values that are patterns, belong to unknown
' characteristics or appear in an expansion set. WriteData then stores one record per still-valid
' cell in GAXL_FILC_DB, tagged with a "column row" reference. AdjustData runs the numbered slice,
' generate and check query chains in that order, and CollectErrors maps the rows of
' GAXL_INVALID_RECORDS back to cells through that reference. Everything accumulates in m_Result
' and m_Success, which Result publishes, while a cached expansion recordset is shared between
' CheckSet calls and dropped when Load gets a different database.
Imports Microsoft.Office.Interop

Imports StrUtils = SAPConsAccess.MyGlobals

'*************************************************************************

Friend Class CUpdateable
    ''' <summary>
    ''' Owner object that supplies validation, translation, message texts, transactions and aspect
    ''' definitions to every step below.
    ''' </summary>
    Private ReadOnly m_Parent As GAXL
    ''' <summary>
    ''' Accumulates messages and exception text; Load clears it at the start of every call, so
    ''' Result reflects only the latest Load.
    ''' </summary>
    Private ReadOnly m_Result As New SAPConsBase.CSetDataResult
    ''' <summary>
    ''' Database of the latest Load; passing a different database to Load discards the CheckSet
    ''' cache held in m_CharIdSet and m_RSSet.
    ''' </summary>
    Private m_DB As Microsoft.Office.Interop.Access.Dao.Database
    ''' <summary>
    ''' Cleared by exceptions in Load and by failing check, transform or slice queries; one such
    ''' failure marks the whole result Failed.
    ''' </summary>
    Private m_Success As Boolean
    ''' <summary>
    ''' Together with m_RSSet, a one-entry cache for CheckSet: the characteristic whose GAXL_EXPAND_
    ''' recordset was last opened, empty while none has been.
    ''' </summary>
    Private m_CharIdSet As String = String.Empty
    ''' <summary>
    ''' Open expansion snapshot for m_CharIdSet, or Nothing when none is open or the query could not
    ''' be opened, in which case CheckSet treats the values as Ok.
    ''' </summary>
    Private m_RSSet As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

    Friend Sub New(ByVal aParent As GAXL)
        m_Parent = aParent
    End Sub

    ''' <summary>
    ''' Runs the whole check for one aspect and set of vectors and leaves the outcome in m_Result
    ''' and m_Success for Result to read. aVectors is enumerated several times here and in
    ''' CopyVectors, so it must yield the same vectors in the same order each time.
    ''' </summary>
    Friend Sub Load(ByVal aDB As Access.Dao.Database, ByVal aAspectId As String, ByVal aVectors As IEnumerable(Of SAPConsBase.CVector))
        ' Profiling slot 0 times everything from here through WriteData; the query chains use slot
        ' 48 and slots from 30 and from 50 upward.
        StrUtils.ProfileInit()
        StrUtils.ProfileStart(0)

        Try
            'log all vectors
            If GAXL.m_Logger.IsDebugEnabled Then
                GAXL.m_Logger.Debug("Updateable Vectors ************************************************************")
                For Each curVector As SAPConsBase.CVector In aVectors
                    GAXL.m_Logger.Debug(curVector.CharId & ", " & curVector.Direction.ToString & ", " & _
                                        curVector.ValueId & ", " & curVector.IsSet.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & curVector.IsNode.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & curVector.CanIgnore.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & _
                                        curVector.HierId)
                Next
                For Each curVector As SAPConsBase.CVector In aVectors
                    GAXL.m_Logger.Debug(curVector.CharId & ", " & curVector.Direction.ToString & ", " & _
                                        curVector.ValueId & ", " & curVector.IsSet.ToString & ", " & curVector.IsNode.ToString & ", " & curVector.CanIgnore.ToString & ", " & _
                                        curVector.HierId)
                Next
                GAXL.m_Logger.Debug("*******************************************************************************")
            End If

            ' The cached expansion recordset belongs to the previous database, so a first or
            ' different database resets the cache before CheckSet can reuse it.
            If m_DB Is Nothing OrElse Not m_DB.Equals(aDB) Then
                m_DB = aDB
                m_CharIdSet = String.Empty
                m_RSSet = Nothing
            End If

            ' Each Load starts from success with no messages and no exception text, and only later
            ' failures change this.
            m_Result.Exception = String.Empty
            m_Success = True
            m_Result.Clear()

            ' The validation calls return nothing that is used here; any exception they raise ends
            ' Load in the Catch blocks below.
            aAspectId = StrUtils.NormalizeID(aAspectId)
            m_Parent.IsValidAspect(aAspectId)

            For Each curVector As SAPConsBase.CVector In aVectors
                ' Normalized ids are written back onto each vector, so CopyVectors and the later
                ' steps see them. ValueId is normalized after CharId because NormalizeInput
                ' receives the already normalized CharId.
                curVector.CharId = StrUtils.NormalizeID(curVector.CharId)
                curVector.ValueId = StrUtils.NormalizeInput(m_Parent, curVector.ValueId, curVector.CharId)

                If curVector.CharId = "KEYFIG" Then
                    m_Parent.IsValidValue("KEYFIG", curVector.ValueId, Nothing)
                End If
                If String.Compare(curVector.CharId, "KEYFIG", StringComparison.InvariantCulture) = 0 Then
                    m_Parent.IsValidValue("KEYFIG", curVector.ValueId, Nothing)
                End If
            Next

            ' Called for X and then Y before CopyVectors, which divides each direction's vector
            ' count by its number of characteristics.
            Call StrUtils.EnsureThatHeaderExists(aVectors, SAPConsBase.DirectionType.X)
            Call StrUtils.EnsureThatHeaderExists(aVectors, SAPConsBase.DirectionType.Y)

            ' Each dimension is indexed first by characteristic and then by position: lX_Dim(c)(p)
            ' is characteristic c at column p, and lY_Dim(c)(p) is characteristic c at row p.
            ' Characteristic index 0 acts as the header whose flag and value decide each whole
            ' column or row.
            Dim lX_Dim, lY_Dim As New CharValDimension
            Dim lFixed As New List(Of CharVal)
            Dim lKeyFigures As New CListAsSet
            CopyVectors(aVectors, lX_Dim, lY_Dim, lFixed, lKeyFigures)

            Dim lFlag As StrUtils.FlagCharType
            ' A column is rejected as soon as one of its values fails CheckSet. The flag is copied
            ' to every characteristic at that position, and the failing value goes into index 0,
            ' so WriteData's message names it. Example: with two X characteristics, if
            ' lX_Dim(1)(4) is a pattern, lX_Dim(0)(4) and lX_Dim(1)(4) both become Pattern and
            ' lX_Dim(0)(4).ValueId takes that value.
            For lIX As Integer = 0 To lX_Dim.Count - 1
                For lIY As Integer = 0 To lX_Dim(lIX).Count - 1
                    If lX_Dim(lIX)(lIY).FlagChar = StrUtils.FlagCharType.Ok Then
                        lFlag = CheckSet(lX_Dim(lIX)(lIY).CharId, lX_Dim(lIX)(lIY).ValueId)
                        If lFlag <> StrUtils.FlagCharType.Ok Then
                            For lC As Integer = 0 To lX_Dim.Count - 1
                                lX_Dim(lC)(lIY).FlagChar = lFlag
                            Next lC
                            lX_Dim(0)(lIY).ValueId = lX_Dim(lIX)(lIY).ValueId
                        End If
                    End If
                Next lIY
            Next lIX
            ' Same rule for the rows of the Y dimension. Positions already flagged, including
            ' Ignore from CopyVectors, are not checked again.
            For lFIY As Integer = 0 To lY_Dim.Count - 1
                For lFIX As Integer = 0 To lY_Dim(lFIY).Count - 1
                    If lY_Dim(lFIY)(lFIX).FlagChar = StrUtils.FlagCharType.Ok Then
                        lFlag = CheckSet(lY_Dim(lFIY)(lFIX).CharId, lY_Dim(lFIY)(lFIX).ValueId)
                        If lFlag <> StrUtils.FlagCharType.Ok Then
                            For lC As Integer = 0 To lY_Dim.Count - 1
                                lY_Dim(lC)(lFIX).FlagChar = lFlag
                            Next lC
                            lY_Dim(0)(lFIX).ValueId = lY_Dim(lFIY)(lFIX).ValueId
                        End If
                    End If
                Next lFIX
            Next lFIY

            lX_Dim.HandleIgnore()
            lY_Dim.HandleIgnore()

            'check for non updateable fixed characteristics
            For Each curCharVal As CharVal In lFixed
                ' A fixed value that fails CheckSet affects every cell, so each cell whose column
                ' and row headers are still Ok gets the error, and Load returns before anything is
                ' written. m_Success stays True and only the messages carry the failure. Example:
                ' 3 Ok columns and 2 Ok rows give 6 messages.
                lFlag = CheckSet(curCharVal.CharId, curCharVal.ValueId)
                If lFlag <> StrUtils.FlagCharType.Ok Then
                    'we found a fixed character which is not updateable -> return all Ignore for those cells, but instead the non updateable error
                    For lX As Integer = 0 To lX_Dim(0).Count - 1 'header
                        If lX_Dim(0)(lX).FlagChar = StrUtils.FlagCharType.Ok Then
                            For lY As Integer = 0 To lY_Dim(0).Count - 1 'header
                                If lY_Dim(0)(lY).FlagChar = StrUtils.FlagCharType.Ok Then
                                    ' The message ID is ZC followed by the flag's integer value,
                                    ' the same form WriteData uses for rejected columns and rows.
                                    m_Result.Messages.Add(New SAPConsBase.CMessageInfo() With {.Row = lY, .Column = lX, _
                                                                                               .Message = m_Parent.R3Message("ZC" & CInt(lFlag), curCharVal.ValueId), _
                                                                                               .MessageType = SAPConsBase.MessageType.Error})
                                End If
                            Next lY
                        End If
                    Next lX

                    StrUtils.ProfilePrint()
                    Exit Sub
                End If
            Next

            For l As Integer = 0 To lKeyFigures.Count - 1
                lKeyFigures(l) = m_Parent.FieldTranslate(lKeyFigures(l), True)
            Next l

            ' Only index 0 of each dimension has its CharId translated, because WriteData takes
            ' field names from position 0 of each characteristic. Each fixed value names its own
            ' field, so every fixed value is translated.
            For Each curCharVal As CharVal In lFixed
                curCharVal.TranslateCharId(m_Parent)
            Next
            For iX As Integer = 0 To lX_Dim.Count - 1
                lX_Dim(iX)(0).TranslateCharId(m_Parent)
            Next
            For iY As Integer = 0 To lY_Dim.Count - 1
                lY_Dim(iY)(0).TranslateCharId(m_Parent)
            Next

            ' WriteData fills GAXL_FILC_DB and runs the transform queries; AdjustData works on
            ' that table afterwards, so this order must stay.
            WriteData(lFixed, lX_Dim, lY_Dim)

            StrUtils.ProfileStop(0)

            AdjustData()

            If GAXL.m_Logger.IsDebugEnabled Then
                GAXL.m_Logger.Debug("Updateable found " & m_Result.Messages.Count & " non updateable cells:")
                For Each curMessageInfo As SAPConsBase.CMessageInfo In m_Result.Messages
                    GAXL.m_Logger.Debug(curMessageInfo.Row & ", " & curMessageInfo.Column & ", " & curMessageInfo.MessageType.ToString & ": " & curMessageInfo.Message)
                Next
            End If
        Catch e As CSAPConsAccessException
            ' m_Success is cleared for every access exception, including ERR_UPDATE.
            m_Success = False
            ' ERR_UPDATE carries a message ID to be shown at Row and Column -1. All other
            ' access errors go through ProcessError into Exception.
            If e.ErrorCode = ERR_UPDATE Then
                m_Result.Messages.Add(New SAPConsBase.CMessageInfo() With {.Row = -1, .Column = -1, _
                                                                           .Message = m_Parent.R3Message(e.MessageID, e.Parameter), _
                                                                           .MessageType = SAPConsBase.MessageType.Error})
            Else
                m_Result.Exception = m_Parent.ProcessError(e)
            End If
        Catch e As Exception
            ' Any other exception records only its message text. Messages added before the
            ' exception stay in m_Result.
            If GAXL.m_Logger.IsErrorEnabled Then GAXL.m_Logger.Error("Exception in method CUpdateable.Load: ", e)
            m_Result.Exception = e.Message
            m_Success = False
        Finally
            ' Runs on every exit, including the early Exit Sub above and both Catch paths.
            StrUtils.ProfilePrint()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the two dimensions, the fixed list and the usable key figures in two passes: the
    ''' first counts positions per characteristic so the dimensions can be sized, and the second
    ''' fills them. The vectors of one characteristic in one direction are expected as one
    ''' contiguous run, because a new characteristic is detected only when CharId differs from the
    ''' previous vector's CharId in that direction.
    ''' </summary>
    Private Sub CopyVectors(ByVal aVectors As IEnumerable(Of SAPConsBase.CVector), ByVal aXDim As CharValDimension, ByVal aYDim As CharValDimension, ByVal aFixed As IList(Of CharVal), ByVal aKeyFigures As IList(Of String))
        If aVectors Is Nothing Then _
              Throw New ArgumentNullException("aVectors", "Parameter aVectors is nothing.")
        If aXDim Is Nothing Then _
            Throw New ArgumentNullException("aXDim", "Parameter aXDim is nothing.")
        If aYDim Is Nothing Then _
            Throw New ArgumentNullException("aYDim", "Parameter aYDim is nothing.")
        If aKeyFigures Is Nothing Then _
            Throw New ArgumentNullException("aKeyFig", "Parameter aKeyFig is nothing.")

        'clear result
        aXDim.Clear()
        aYDim.Clear()
        aFixed.Clear()
        aKeyFigures.Clear()

        Dim lTempKeyFigures As New CListAsSet

        Dim lIsBreakdown As Boolean

        Dim lXCount As Integer = 0
        Dim lYCount As Integer = 0

        Dim lX As New CListAsSet
        Dim lY As New CListAsSet

        Dim lX_Id As String = String.Empty
        Dim lY_Id As String = String.Empty

        'first round: get all X and Y dimensions and their lengths
        For Each curVector As SAPConsBase.CVector In aVectors
            ' Every characteristic, fixed ones included, is validated before anything is sized.
            m_Parent.IsValidCharacteristic(curVector.CharId)

            Select Case curVector.Direction
                Case SAPConsBase.DirectionType.X
                    ' The counters include every vector of the direction, and the
                    ' per-characteristic length comes from the division after the loop.
                    If String.Compare(lX_Id, curVector.CharId, StringComparison.InvariantCulture) <> 0 Then
                        lX.Add(curVector.CharId)
                        lX_Id = curVector.CharId
                    End If
                    lXCount += 1
                Case SAPConsBase.DirectionType.Y
                    If String.Compare(lY_Id, curVector.CharId, StringComparison.InvariantCulture) <> 0 Then
                        lY.Add(curVector.CharId)
                        lY_Id = curVector.CharId
                    End If
                    lYCount += 1

                Case SAPConsBase.DirectionType.None

            End Select
        Next curVector

        ' Assumes every characteristic of a direction has the same number of positions: 6 X
        ' vectors over 2 characteristics give 3 columns. The division yields a floating value that
        ' is converted back to Integer, so 7 over 2 gives 3.5, which becomes 4.
        lXCount = lXCount / lX.Count
        lYCount = lYCount / lY.Count

        aXDim.SetDimensions(lX, lXCount)
        aYDim.SetDimensions(lY, lYCount)

        'second round: get all values

        lXCount = 0
        lYCount = 0
        lX_Id = String.Empty
        lY_Id = String.Empty

        Dim lTempCharVal As CharVal
        Dim lAspectDefinition As CAspectDefinition.CCharDefinitionAccess

        For Each curVector As SAPConsBase.CVector In aVectors

            Select Case curVector.Direction
                Case SAPConsBase.DirectionType.None
                    ' Fixed values carry no flag and no parent characteristic; a KEYFIG value is
                    ' also collected as a key figure candidate.
                    lTempCharVal = New CharVal(curVector.CharId)
                    If String.Compare(curVector.CharId, "KEYFIG", StringComparison.InvariantCulture) = 0 Then
                        lTempKeyFigures.Add(curVector.ValueId)
                    End If
                    lIsBreakdown = False
                    lAspectDefinition = m_Parent.CAspectDefinition.GetAspectDefinition(curVector.CharId, True)
                    If lAspectDefinition IsNot Nothing Then lIsBreakdown = lAspectDefinition.IsBreakdown
                    lTempCharVal.ValueId = curVector.ValueId
                    ' An empty value of a breakdown characteristic is replaced by "NNNN", which
                    ' CheckSet accepts as Ok for breakdown characteristics.
                    If lIsBreakdown AndAlso
                       String.IsNullOrEmpty(lTempCharVal.ValueId) Then lTempCharVal.ValueId = "NNNN"
                    lTempCharVal.IsNode = curVector.IsNode
                    lTempCharVal.HierarchyId = curVector.HierId
                    aFixed.Add(lTempCharVal)

                Case SAPConsBase.DirectionType.X
                    ' The aspect definition is looked up once per run, and lXCount restarts at 0,
                    ' so each characteristic's values fill positions 0, 1, 2 and so on.
                    If String.Compare(lX_Id, curVector.CharId, StringComparison.InvariantCulture) <> 0 Then
                        lX_Id = curVector.CharId
                        lXCount = 0
                        lIsBreakdown = False
                        lAspectDefinition = m_Parent.CAspectDefinition.GetAspectDefinition(lX_Id, True)
                        If lAspectDefinition IsNot Nothing Then lIsBreakdown = lAspectDefinition.IsBreakdown
                    End If

                    If String.Compare(curVector.CharId, "KEYFIG", StringComparison.InvariantCulture) = 0 Then
                        lTempKeyFigures.Add(curVector.ValueId)
                    End If

                    lTempCharVal = New CharVal(curVector.CharId)
                    ' A CanIgnore vector keeps no value and starts flagged Ignore, so the CheckSet
                    ' loops in Load skip it. For a breakdown characteristic its empty value still
                    ' becomes "NNNN".
                    If curVector.CanIgnore Then
                        lTempCharVal.FlagChar = StrUtils.FlagCharType.Ignore
                    Else
                        lTempCharVal.FlagChar = StrUtils.FlagCharType.Ok
                        lTempCharVal.ValueId = curVector.ValueId
                    End If
                    If lIsBreakdown AndAlso
                       String.IsNullOrEmpty(lTempCharVal.ValueId) Then lTempCharVal.ValueId = "NNNN"
                    lTempCharVal.IsNode = curVector.IsNode
                    lTempCharVal.HierarchyId = curVector.HierId
                    lTempCharVal.ParentCharId = curVector.ParentCharId

                    aXDim.SetCharVal(lTempCharVal, lXCount)
                    lXCount += 1

                Case SAPConsBase.DirectionType.Y
                    ' Same handling as for X, producing the row positions.
                    If String.Compare(lY_Id, curVector.CharId, StringComparison.InvariantCulture) <> 0 Then
                        lY_Id = curVector.CharId
                        lYCount = 0
                        lIsBreakdown = False
                        lAspectDefinition = m_Parent.CAspectDefinition.GetAspectDefinition(lY_Id, True)
                        If lAspectDefinition IsNot Nothing Then lIsBreakdown = lAspectDefinition.IsBreakdown
                    End If

                    If String.Compare(curVector.CharId, "KEYFIG", StringComparison.InvariantCulture) = 0 Then
                        lTempKeyFigures.Add(curVector.ValueId)
                    End If

                    lTempCharVal = New CharVal(curVector.CharId)
                    If curVector.CanIgnore Then
                        lTempCharVal.FlagChar = StrUtils.FlagCharType.Ignore
                    Else
                        lTempCharVal.FlagChar = StrUtils.FlagCharType.Ok
                        lTempCharVal.ValueId = curVector.ValueId
                    End If
                    If lIsBreakdown AndAlso
                       String.IsNullOrEmpty(lTempCharVal.ValueId) Then lTempCharVal.ValueId = "NNNN"

                    lTempCharVal.IsNode = curVector.IsNode
                    lTempCharVal.HierarchyId = curVector.HierId
                    lTempCharVal.ParentCharId = curVector.ParentCharId

                    aYDim.SetCharVal(lTempCharVal, lYCount)
                    lYCount += 1
            End Select
        Next

        For Each curKeyFig As String In lTempKeyFigures
            Try
                Dim lKeyFigure = m_Parent.KeyFigure(curKeyFig) 'check if the keyfigure has a Unit assigned -a NA-Unit is not OK in this updatemethod!
                aKeyFigures.Add(curKeyFig)
            Catch e As Exception
                'keyfigure not unique, has no unit assigned or unit is NA/dimensionless -> nothing to do, don't add to result
            End Try
        Next


    End Sub

    Private Sub GenerateData()
        Dim lGenerateToDo As Access.Dao.QueryDef
        Dim lQuery As Access.Dao.QueryDef
        Dim lRS As Access.Dao.Recordset = Nothing
        Dim lNo As Integer = 0

        lGenerateToDo = MyGlobals.OpenQuery("GAXL_GENERATE_TODO", m_DB)
        If lGenerateToDo Is Nothing Then Return

        lRS = lGenerateToDo.OpenRecordset()

        ' Every row of GAXL_GENERATE_TODO is fed as parameters into the numbered
        ' GAXL_GENERATE_ queries. The chain stops at the first missing or failing query, and a
        ' failure here does not mark the result as failed.
        While Not lRS.EOF
            m_Parent.BeginTrans()
            Try
                lNo = 0
                While True
                    Try
                        lQuery = MyGlobals.OpenQuery("GAXL_GENERATE_" & lNo, m_DB)
                    Catch e As Exception
                        lQuery = Nothing
                    End Try

                    If lQuery Is Nothing Then Exit While

                    MyGlobals.ReplaceParameterQuery(lQuery, lRS)

                    Try
                        lQuery.Execute(Access.Dao.RecordsetOptionEnum.dbFailOnError)
                    Catch e As Exception
                        Exit While
                    End Try

                    lNo += 1
                End While
            Finally
                m_Parent.CommitTrans()
            End Try
            lRS.MoveNext()
        End While
        lRS.Close()
    End Sub

    ''' <summary>
    ''' Runs GAXL_CHECK_0, GAXL_CHECK_1 and so on until a query cannot be opened. A query that fails
    ''' to execute clears m_Success but does not stop the later checks. Unlike the other chains, it
    ''' opens no transaction of its own.
    ''' </summary>
    Private Sub CheckData()
        Dim lQuery As Access.Dao.QueryDef
        Dim lNo As Integer = 0

        Do
            Try
                lQuery = MyGlobals.OpenQuery("GAXL_CHECK_" & lNo, m_DB)
            Catch e As Exception
                lQuery = Nothing
            End Try

            If lQuery Is Nothing Then Exit Do
            Try
                lQuery.Execute(Access.Dao.RecordsetOptionEnum.dbFailOnError)
            Catch e As Exception
                m_Success = False
            End Try

            lNo += 1
        Loop
    End Sub

    ''' <summary>
    ''' Rebuilds GAXL_FILC_DB with one record per cell whose column and row are both Ok, then runs
    ''' TransformData, all in one transaction. Any exception rolls the transaction back and is
    ''' rethrown, so Load's Catch records it and no partly written table is committed.
    ''' </summary>
    Private Sub WriteData(ByVal aFixed As IEnumerable(Of CharVal), ByVal aXDim As CharValDimension, ByVal aYDim As CharValDimension)
        If aFixed Is Nothing Then _
            Throw New ArgumentNullException("aFixed", "Parameter aFixed is nothing.")
        If aXDim Is Nothing Then _
            Throw New ArgumentNullException("aXDim", "Parameter aXDim is nothing.")
        If aYDim Is Nothing Then _
            Throw New ArgumentNullException("aYDim", "Parameter aYDim is nothing.")

        Dim lFILC_DB As Access.Dao.Recordset = Nothing
        Dim lKeyFigYX As String = String.Empty

        m_Parent.BeginTrans()
        Try
            ' The table is emptied first so that only cells of this Load are there for the queries
            ' that follow.
            m_DB.Execute("delete * from gaxl_filc_db")
            lFILC_DB = m_DB.OpenRecordset("GAXL_FILC_DB")

            'write data
            For lIX As Integer = 0 To aXDim(0).Count - 1
                ' An X header flagged Ignore produces neither a row nor a message. Any other
                ' non-Ok flag gives an error for every row of that column.
                If aXDim(0)(lIX).FlagChar <> StrUtils.FlagCharType.Ok Then
                    'for all others maybe some error message is written
                    If aXDim(0)(lIX).FlagChar <> StrUtils.FlagCharType.Ignore Then
                        For lIY As Integer = 0 To aYDim(0).Count - 1
                            m_Result.Messages.Add(New SAPConsBase.CMessageInfo() With {.Row = lIY, .Column = lIX, _
                                                                                       .Message = m_Parent.R3Message("ZC" & CInt(aXDim(0)(lIX).FlagChar), aXDim(0)(lIX).ValueId), _
                                                                                       .MessageType = SAPConsBase.MessageType.Error})
                        Next
                    End If
                Else
                    For lIY As Integer = 0 To aYDim(0).Count - 1
                        If aYDim(0)(lIY).FlagChar <> StrUtils.FlagCharType.Ok Then
                            'for all others some error message is written
                            If aYDim(0)(lIY).FlagChar <> StrUtils.FlagCharType.Ignore Then
                                m_Result.Messages.Add(New SAPConsBase.CMessageInfo() With {.Row = lIY, .Column = lIX, _
                                                                                           .Message = m_Parent.R3Message("ZC" & CInt(aYDim(0)(lIY).FlagChar), aYDim(0)(lIY).ValueId), _
                                                                                           .MessageType = SAPConsBase.MessageType.Error})
                            End If
                        Else
                            ' Values are written fixed first, then X, then Y. For KEYFIG the value
                            ' instead selects the key-figure field, so a Y key figure wins over an
                            ' X one, which wins over a fixed one.
                            lFILC_DB.AddNew()

                            For Each curCharVal As CharVal In aFixed
                                If String.IsNullOrEmpty(curCharVal.CharId) Then Continue For
                                If String.Compare(curCharVal.CharId, "KEYFIG", StringComparison.InvariantCulture) = 0 Then
                                    lKeyFigYX = m_Parent.FieldTranslate(curCharVal.ValueId, True)
                                Else
                                    lFILC_DB.Fields(curCharVal.CharId).Value = curCharVal.ValueId
                                End If
                            Next

                            ' Field names come from index 0 of each characteristic, as translated
                            ' in Load, and the value comes from this column's position. A
                            ' characteristic whose value here is not Ok is left out of the record.
                            For lIXFields As Integer = 0 To aXDim.Count - 1
                                If String.IsNullOrEmpty(aXDim(lIXFields)(0).CharId) OrElse _
                                   aXDim(lIXFields)(lIX).FlagChar <> StrUtils.FlagCharType.Ok Then Continue For
                                If aXDim(lIXFields)(0).CharId = "KEYFIG" Then
                                    lKeyFigYX = m_Parent.FieldTranslate(aXDim(lIXFields)(lIX).ValueId, True)
                                Else
                                    lFILC_DB.Fields(aXDim(lIXFields)(0).CharId).Value = aXDim(lIXFields)(lIX).ValueId
                                End If
                            Next

                            For lIYFields As Integer = 0 To aYDim.Count - 1
                                If String.IsNullOrEmpty(aYDim(lIYFields)(0).CharId) OrElse _
                                   aYDim(lIYFields)(lIY).FlagChar <> StrUtils.FlagCharType.Ok Then Continue For
                                If aYDim(lIYFields)(0).CharId = "KEYFIG" Then
                                    lKeyFigYX = m_Parent.FieldTranslate(aYDim(lIYFields)(lIY).ValueId, True)
                                Else
                                    lFILC_DB.Fields(aYDim(lIYFields)(0).CharId).Value = aYDim(lIYFields)(lIY).ValueId
                                End If
                            Next

                            ' The cell's key-figure field is set to 0, and the field named "Ref"
                            ' plus that name gets "column row": column 2 and row 5 give "2 5",
                            ' which MessageAppend later parses back into Column 2, Row 5.
                            ' lKeyFigYX keeps the last key figure chosen, also across records.
                            lFILC_DB.Fields(lKeyFigYX).Value = 0
                            MyGlobals.SetString(lFILC_DB.Fields("Ref" & lKeyFigYX), (lIX & " " & lIY))
                            lFILC_DB.Update(Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)
                        End If
                    Next
                End If
            Next

            ' Runs before the commit and inside this transaction, so the transform queries see the
            ' rows just added, and anything it throws rolls them back as well.
            TransformData()

            m_Parent.CommitTrans()
        Catch
            m_Parent.Rollback()
            Throw
        Finally
            If lFILC_DB IsNot Nothing Then lFILC_DB.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Executes GAXL_TRANSFORM_0, GAXL_TRANSFORM_1 and so on in number order until one cannot be
    ''' opened. The Return inside Try still runs the Finally, so the transaction is always
    ''' committed. A failing query clears m_Success but the chain goes on, and each query is timed
    ''' in profiling slot 50 plus its number.
    ''' </summary>
    Private Sub TransformData()
        Dim lNo As Integer = 0
        Dim lQuery As Access.Dao.QueryDef

        m_Parent.BeginTrans()
        Try
            Do
                Try
                    lQuery = MyGlobals.OpenQuery("GAXL_TRANSFORM_" & lNo, m_DB)
                Catch e As Exception
                    lQuery = Nothing
                End Try

                If lQuery Is Nothing Then Return

                MyGlobals.ProfileStart(50 + lNo)
                Try
                    lQuery.Execute(Access.Dao.RecordsetOptionEnum.dbFailOnError)
                Catch e As Exception
                    m_Success = False
                End Try
                MyGlobals.ProfileStop(50 + lNo)

                lNo += 1
            Loop
        Finally
            m_Parent.CommitTrans()
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as TransformData for the GAXL_SLICE_GET_ queries, timed in slots 30 plus their
    ''' number; it runs first in AdjustData, on the table WriteData filled.
    ''' </summary>
    Private Sub PrepareDataSlice()
        Dim lNo As Integer = 0
        Dim lQuery As Access.Dao.QueryDef

        m_Parent.BeginTrans()
        Try
            Do
                Try
                    lQuery = MyGlobals.OpenQuery("GAXL_SLICE_GET_" & lNo, m_DB)
                Catch e As Exception
                    lQuery = Nothing
                End Try

                If lQuery Is Nothing Then Return

                MyGlobals.ProfileStart(30 + lNo)
                Try
                    lQuery.Execute(Access.Dao.RecordsetOptionEnum.dbFailOnError)
                Catch e As Exception
                    m_Success = False
                End Try
                MyGlobals.ProfileStop(30 + lNo)

                lNo += 1
            Loop
        Finally
            m_Parent.CommitTrans()
        End Try
    End Sub

    ''' <summary>
    ''' These steps run after WriteData in a fixed order. CollectErrors comes last, so
    ''' GAXL_INVALID_RECORDS is read only after all preparing, generating and checking queries have
    ''' run.
    ''' </summary>
    Private Sub AdjustData()
        'prepare and copy data to datatable
        Call PrepareDataSlice()

        'call User-Exit (generate all missing data) (which is error prone)
        Call GenerateData()
        'check all data
        Call CheckData()

        'collect all error into m_result
        Call CollectErrors()
    End Sub

    ''' <summary>
    ''' Classifies one value. A pattern gives Pattern, and a characteristic without an aspect
    ''' definition gives UnknownChar. A breakdown characteristic's "NNNN" gives Ok. Otherwise the
    ''' value gives Set if it appears as set_id in the characteristic's GAXL_EXPAND_ query, and Ok
    ''' if not.
    ''' </summary>
    Private Function CheckSet(ByVal aCharId As String, ByVal aCharVal As String) As StrUtils.FlagCharType
        If StrUtils.IsPattern(aCharVal) Then Return StrUtils.FlagCharType.Pattern

        Dim lAspectDefinition As CAspectDefinition.CCharDefinitionAccess
        lAspectDefinition = m_Parent.CAspectDefinition.GetAspectDefinition(aCharId, True)
        If lAspectDefinition Is Nothing Then Return StrUtils.FlagCharType.UnknownChar
        If lAspectDefinition.IsBreakdown AndAlso
           aCharVal = "NNNN" Then Return StrUtils.FlagCharType.Ok

        StrUtils.ProfileStart(48)

        ' Only the most recent characteristic's recordset is kept, so calls grouped by
        ' characteristic, as in Load's loops, open each expansion query once. A missing or failing
        ' query leaves m_RSSet Nothing while m_CharIdSet is still updated, so every value of that
        ' characteristic counts as Ok.
        If String.Compare(m_CharIdSet, aCharId, StringComparison.InvariantCulture) <> 0 Then
            If m_RSSet IsNot Nothing Then m_RSSet.Close()
            Try
                m_RSSet = MyGlobals.OpenQuery("GAXL_EXPAND_" & aCharId, m_DB).OpenRecordset(Access.Dao.RecordsetTypeEnum.dbOpenSnapshot)
            Catch e As Exception
                m_RSSet = Nothing
            End Try
            m_CharIdSet = aCharId
        End If

        Dim lReturnValue As StrUtils.FlagCharType
        lReturnValue = StrUtils.FlagCharType.Ok
        If m_RSSet IsNot Nothing Then
            ' Double quotes in the value are doubled inside the quoted criterion: a"b is searched
            ' as "a""b".
            m_RSSet.FindFirst("set_id = """ & Replace(aCharVal, """", """""") & """")
            If Not m_RSSet.NoMatch Then lReturnValue = StrUtils.FlagCharType.Set
        End If

        StrUtils.ProfileStop(48)
        Return lReturnValue

    End Function

    ''' <summary>
    ''' Turns every non-null field after the first of each GAXL_INVALID_RECORDS row into one error
    ''' message, using that field's value as the cell reference.
    ''' </summary>
    Private Sub CollectErrors()
        Dim lCollectErrors As Access.Dao._QueryDef

        lCollectErrors = MyGlobals.OpenQuery("GAXL_INVALID_RECORDS", m_DB)
        ' Without the collecting query no cell errors can be reported. ERR_UPDATE makes
        ' Load turn this into a single message for the whole grid.
        If lCollectErrors Is Nothing Then _
            Throw New CSAPConsAccessException With {.ErrorCode = ERR_UPDATE, .MessageID = "ZUE"}
        Dim lRS As Access.Dao.Recordset = lCollectErrors.OpenRecordset()

        ' An exception while reading adds one general ZIE message at -1, -1 and leaves m_Success
        ' unchanged; messages appended before it stay.
        Try
            Dim lSubrc As String

            While Not lRS.EOF
                For lI As Integer = 1 To lRS.Fields.Count - 1
                    If Not MyGlobals.IsDBNull(lRS.Fields(lI)) Then
                        lSubrc = MyGlobals.GetString(lRS.Fields("subrc"))
                        ' A one-character subrc gets an E in front: subrc 5 gives message ID ZE5,
                        ' while a longer subrc such as 12 gives Z12.
                        If lSubrc.Length = 1 Then lSubrc = "E" & lSubrc
                        MessageAppend(lRS.Fields(lI).Value, "Z" & lSubrc)
                    End If
                Next lI
                lRS.MoveNext()
            End While
        Catch e As Exception
            If GAXL.m_Logger.IsErrorEnabled Then GAXL.m_Logger.Error("Exception in method CollectErrors: ", e)
            m_Result.Messages.Add(New SAPConsBase.CMessageInfo() With {.Row = -1, .Column = -1, _
                                                                       .Message = m_Parent.R3Message("ZIE", Nothing), _
                                                                       .MessageType = SAPConsBase.MessageType.Error})
        Finally
            lRS.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the message text and places it by the "X Y" reference in aX_Y: "3 7" gives Column
    ''' 3, Row 7. Text that does not split on single spaces into exactly two integers, such as "3
    ''' 7" or an empty string, becomes a global message at -1, -1. An empty aParam passes Nothing to
    ''' R3Message.
    ''' </summary>
    Private Sub MessageAppend(ByVal aX_Y As String, ByVal aID As String, Optional ByVal aParam As String = "")
        Dim lValue As String

        If String.IsNullOrEmpty(aParam) Then
            lValue = m_Parent.R3Message(aID, Nothing)
        Else
            lValue = m_Parent.R3Message(aID, aParam)
        End If

        Dim lX, lY As Integer

        Try
            Dim lResult As String() = aX_Y.Split(New Char() {" "c})
            If lResult.Length <> 2 Then Throw New ApplicationException

            lX = Integer.Parse(lResult(0), System.Globalization.NumberStyles.AllowLeadingWhite Or System.Globalization.NumberStyles.AllowTrailingWhite Or _
                                           System.Globalization.NumberStyles.AllowLeadingSign Or System.Globalization.NumberStyles.AllowTrailingSign)
            lY = Integer.Parse(lResult(1), System.Globalization.NumberStyles.AllowLeadingWhite Or System.Globalization.NumberStyles.AllowTrailingWhite Or _
                                           System.Globalization.NumberStyles.AllowLeadingSign Or System.Globalization.NumberStyles.AllowTrailingSign)

        Catch e As Exception
            If GAXL.m_Logger.IsWarnEnabled Then GAXL.m_Logger.Warn("Method MessageAppend: Cannot retrieve X and Y from message -> using -1 (i.e. global message).")
            lX = -1
            lY = -1
        End Try

        m_Result.Messages.Add(New SAPConsBase.CMessageInfo() With {.Row = lY, .Column = lX, _
                                                                   .Message = lValue, _
                                                                   .MessageType = SAPConsBase.MessageType.Error})
    End Sub


    ''' <summary>
    ''' Writes the success flag into m_Result on every read, so it matches the latest Load, then
    ''' returns the result of Clone rather than m_Result itself.
    ''' </summary>
    Public ReadOnly Property Result As SAPConsBase.CSetDataResult
        Get
            m_Result.SuccessFlag = If(m_Success, SAPConsBase.SetDataResultType.Successful, SAPConsBase.SetDataResultType.Failed)
            Return DirectCast(m_Result.Clone, SAPConsBase.CSetDataResult)
        End Get
    End Property

End Class
