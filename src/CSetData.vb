' Writes one grid of scaled integer cell values into an Access database through DAO and merges
' them into the stored data. Load normalizes the header vectors, then CopyVectors splits them into
' fixed values, an X dimension (columns) and a Y dimension (rows). Load tests every value with
' Check, rounds excess decimals with CheckUnits, and has WriteData put one GAXL_FILC_DB record per
' accepted cell. AdjustData and UpdateData then run chains of numbered saved queries that end
' where OpenQuery supplies no query for the next number. Steps share the m_Result message list,
' with -1 for global messages, and the m_Success flag that later steps read.
Imports System.Text

Imports SAPConsBase

''' <summary>
''' One instance serves repeated Load calls. Result holds the messages of the last call, and Check
''' keeps its authorization query and set recordset per char id across calls on one database.
''' </summary>
Friend Class CSetData

    ''' <summary>
    ''' Supplies messages, field-name translation, aspect definitions, key figures and the
    ''' BeginTrans, CommitTrans and Rollback calls that the write steps make.
    ''' </summary>
    Private ReadOnly m_Parent As GAXL
    Private ReadOnly m_Result As New CSetDataResult
    ''' <summary>
    ''' Assigned by Load. Every private step runs its queries against it, and the caches of Check
    ''' are only valid for it.
    ''' </summary>
    Private m_DB As Microsoft.Office.Interop.Access.Dao.Database
    ''' <summary>
    ''' Overall outcome of the current Load. Steps only ever clear it. PostprocessDataSlice reads it
    ''' to decide whether to run and whether to commit, and Result maps it to SuccessFlag.
    ''' </summary>
    Private m_Success As Boolean
    ''' <summary>
    ''' Char id whose GAXL_EXPAND_ snapshot is held in m_RSSet. It is empty when nothing is cached.
    ''' </summary>
    Private m_CharIdSet As String = String.Empty
    ''' <summary>
    ''' Char id whose GAXL_AUTH_VAL_WRITE_ query is held in m_Query. It is also recorded when the
    ''' query could not be opened, so that failure is cached as well.
    ''' </summary>
    Private m_CharIdAuth As String = String.Empty
    ''' <summary>
    ''' Snapshot of set ids for m_CharIdSet, searched with FindFirst. It is Nothing when that char
    ''' id has no expand query.
    ''' </summary>
    Private m_RSSet As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
    Private m_Query As Microsoft.Office.Interop.Access.Dao.QueryDef = Nothing

    Friend Sub New(ByVal aParent As GAXL)
        m_Parent = aParent
    End Sub

    ''' <summary>
    ''' Runs the whole write in a fixed order: update-mode check, normalization, CopyVectors, Check
    ''' on every column, row and fixed value, CheckUnits, WriteData, then AdjustData, UpdateData and
    ''' validation. Problems with single cells become messages. Exceptions from the steps are caught
    ''' at the end and stored in m_Result.Exception with m_Success cleared. The caller reads the
    ''' outcome through Result.
    ''' </summary>
    Friend Sub Load( _
            ByVal aDB As Microsoft.Office.Interop.Access.Dao.Database, _
            ByVal aAspectId As String, _
            ByVal aSignHandling As SignHandlingType, _
            ByVal aSimulate As Boolean, _
            ByVal aValidation As Boolean, _
            ByVal aVectors As IEnumerable(Of CVector), _
            ByVal aData As IEnumerable(Of CDataInstance), _
            ByVal aUpdateMode As UpdateModeType)

        MyGlobals.ProfileInit()
        MyGlobals.ProfileStart(MyGlobals.Profile.SetData)

        Const xStartSetData As Integer = 7
        MyGlobals.ProfileStart(xStartSetData)

        Dim xResult As MyGlobals.FlagCharType

        ' CopyVectors fills all four. xKeyFigs gets the accepted key figure ids, xXDim the column
        ' chars, xYDim the row chars and xFixed the values that apply to the whole grid.
        Dim xKeyFigs As New CListAsSet
        Dim xXDim As New CharValDimension
        Dim xYDim As New CharValDimension
        Dim xFixed As New List(Of CharVal)

        '---------------------------------------------------------------------------------------------------------------------------
        ' Check Updatemode
        '---------------------------------------------------------------------------------------------------------------------------
        If aUpdateMode <> UpdateModeType.Unconditional Then
            ' Every mode other than Unconditional is rejected before the Try, so the database
            ' reference and the Check caches stay as they were. The message OU3 takes the text of
            ' UM3 as its parameter.
            m_Result.Clear()
            m_Result.Exception = m_Parent.R3Message("OU3", m_Parent.R3Message("UM3"))
            m_Success = False
            Exit Sub
        End If

        Try
            '-----------------------------------------------------------------------------------------------------------------------
            ' debugging
            '-----------------------------------------------------------------------------------------------------------------------
            If GAXL.m_Logger.IsDebugEnabled Then
                ' Logged before normalization, so the debug output shows the ids exactly as the
                ' caller passed them.
                GAXL.m_Logger.Debug( _
                        "SetData Vectors ***************************************************************")

                For Each xVector As CVector In aVectors
                    GAXL.m_Logger.Debug( _
                        xVector.CharId + ", " + _
                        xVector.Direction.ToString + ", " + _
                        xVector.ValueId + ", " + _
                        xVector.IsSet.ToString(System.Globalization.CultureInfo.InvariantCulture) + ", " + _
                        xVector.IsNode.ToString(System.Globalization.CultureInfo.InvariantCulture) + ", " + _
                        xVector.CanIgnore.ToString(System.Globalization.CultureInfo.InvariantCulture) + ", " + _
                        xVector.HierId _
                    )
                Next
                GAXL.m_Logger.Debug( _
                        "*******************************************************************************")

                GAXL.m_Logger.Debug( _
                        "SetData Data ******************************************************************")
                For Each xData As CDataInstance In aData
                    GAXL.m_Logger.Debug( _
                        xData.Column.ToString(System.Globalization.CultureInfo.InvariantCulture) + ", " + _
                        xData.Row.ToString(System.Globalization.CultureInfo.InvariantCulture) + ", " + _
                        xData.Value.ToString(System.Globalization.CultureInfo.InvariantCulture) + ", " + _
                        xData.DecimalPlaces.ToString(System.Globalization.CultureInfo.InvariantCulture) + ", " + _
                        xData.Unit _
                    )
                Next
                GAXL.m_Logger.Debug( _
                        "*******************************************************************************")
            End If

            ' The database is replaced only when a different one is passed, and then the per char
            ' id caches of Check are dropped.
            If m_DB Is Nothing OrElse Not Object.Equals(m_DB, aDB) Then
                m_DB = aDB
                m_CharIdSet = String.Empty
                m_CharIdAuth = String.Empty
                m_RSSet = Nothing
            End If

            ' Reset for this call. No step below sets m_Success back to True, so a failure
            ' anywhere keeps the whole Load failed.
            m_Result.Exception = String.Empty
            m_Success = True
            m_Result.Clear()

            '------------------------------------------------------------------------------------------------------------------------
            ' normalize id's
            '------------------------------------------------------------------------------------------------------------------------
            ' aspect id
            m_Parent.IsValidAspect(MyGlobals.NormalizeID(aAspectId))

            'vector charid and value
            MyGlobals.ProfileStart(42)
            ' CharId is normalized first because NormalizeInput receives the normalized CharId
            ' when it normalizes ValueId. Values of the KEYFIG char are also checked with
            ' IsValidValue.
            For Each xVector As CVector In aVectors
                xVector.CharId = MyGlobals.NormalizeID(xVector.CharId)
                xVector.ValueId = MyGlobals.NormalizeInput(m_Parent, xVector.ValueId, xVector.CharId)
                If String.Compare(xVector.CharId, "KEYFIG", StringComparison.InvariantCulture) = 0 Then
                    m_Parent.IsValidValue("KEYFIG", xVector.ValueId, Nothing)
                End If
            Next
            ' Called for both directions after normalization and before CopyVectors, which sizes
            ' the dimensions from the InHead and InItem vectors.
            MyGlobals.EnsureThatHeaderExists(aVectors, DirectionType.InHead)
            MyGlobals.EnsureThatHeaderExists(aVectors, DirectionType.InItem)
            MyGlobals.ProfileStop(42)

            '------------------------------------------------------------------------------------------------------------------------
            ' split aVectors und aData into the parts "fixed", "X-data-dimension", "Y-data-dimension" 
            '------------------------------------------------------------------------------------------------------------------------
            MyGlobals.ProfileStart(43)
            CopyVectors(aVectors, xXDim, xYDim, xFixed, xKeyFigs)
            MyGlobals.ProfileStop(43)

            '------------------------------------------------------------------------------------------------------------------------
            ' fill and check aData (assumption: data is parallel to aVectors or one Y- and one X-vector)
            ' replace pattern and authorization with unconditional CharVal
            '------------------------------------------------------------------------------------------------------------------------
            MyGlobals.ProfileStart(55)

            ' fixed
            For j As Integer = 0 To xXDim.Count - 1
                ' xXDim(j)(iFixed) is char j at column iFixed. Only cells still flagged Ok are
                ' checked. On a failure the result goes to every char of that column, and the
                ' failing value goes to char 0, because WriteData reads only char 0 for its flag
                ' and message. Example: at column 2, A is Ok and B has a bad value V. Afterwards
                ' xXDim(0)(2) and xXDim(1)(2) carry B's flag, and xXDim(0)(2).ValueId is V. Later
                ' chars skip the column because its flag is no longer Ok.
                For iFixed As Integer = 0 To xXDim(j).Count - 1
                    If xXDim(j)(iFixed).FlagChar = MyGlobals.FlagCharType.Ok Then
                        xResult = Check(xXDim(j)(iFixed).CharId, xXDim(j)(iFixed).ValueId)
                        If xResult <> MyGlobals.FlagCharType.Ok Then
                            For i As Integer = 0 To xXDim.Count - 1
                                xXDim(i)(iFixed).FlagChar = xResult
                            Next
                            xXDim(0)(iFixed).ValueId = xXDim(j)(iFixed).ValueId
                        End If
                    End If
                Next
            Next

            ' dimension
            For k As Integer = 0 To xYDim.Count - 1
                ' Same propagation for rows. xYDim(k)(iDim) is char k at row iDim, and the bound
                ' is taken from the length of char 0. A failure marks every char of that row and
                ' moves the failing value into char 0 for WriteData's message.
                For iDim As Integer = 0 To xYDim(0).Count - 1
                    If xYDim(k)(iDim).FlagChar = MyGlobals.FlagCharType.Ok Then
                        xResult = Check(xYDim(k)(iDim).CharId, xYDim(k)(iDim).ValueId)

                        If xResult <> MyGlobals.FlagCharType.Ok Then
                            For i As Integer = 0 To xYDim.Count - 1
                                xYDim(i)(iDim).FlagChar = xResult
                            Next
                            xYDim(0)(iDim).ValueId = xYDim(k)(iDim).ValueId
                        End If
                    End If
                Next
            Next


            MyGlobals.ProfileStop(55)

            MyGlobals.ProfileStart(44)
            ' Runs after the flags are final, so it sees the Check results together with the
            ' Ignore flags that CopyVectors set.
            xXDim.HandleIgnore()
            xYDim.HandleIgnore()
            MyGlobals.ProfileStop(44)

            '------------------------------------------------------------------------------------------------------------------------
            ' aspect and partners
            '
            ' assumption: no pattern
            '------------------------------------------------------------------------------------------------------------------------
            For Each xPartnerCharVal As CharVal In xFixed
                ' Fixed values apply to every cell, so one failing value rejects the whole grid.
                ' An error is added for each cell whose column and row are both Ok. Then m_Success
                ' is cleared and Load returns before anything is written. Example: 2 Ok columns
                ' and 3 Ok rows give 6 messages, each with id "ZC" plus the numeric value of the
                ' flag and naming the failing value.
                xResult = Check(xPartnerCharVal.CharId, xPartnerCharVal.ValueId)
                If xResult <> MyGlobals.FlagCharType.Ok Then
                    For iColumn As Integer = 0 To xXDim(0).Count - 1
                        If xXDim(0)(iColumn).FlagChar = MyGlobals.FlagCharType.Ok Then
                            For iRow As Integer = 0 To xYDim(0).Count - 1
                                If xYDim(0)(iRow).FlagChar = MyGlobals.FlagCharType.Ok Then
                                    m_Result.Messages.Add(New CMessageInfo With { _
                                        .Row = iRow, _
                                        .Column = iColumn, _
                                        .Message = m_Parent.R3Message("ZC" & xResult, xPartnerCharVal.ValueId), _
                                        .MessageType = MessageType.Error _
                                    })
                                End If

                            Next
                        End If
                    Next
                    ' Returning here skips WriteData and all merge steps. The outer Finally still
                    ' stops the timer and prints the profile.
                    m_Success = False
                    MyGlobals.ProfilePrint()
                    Exit Sub
                End If
            Next

            '------------------------------------------------------------------------------------------------------------------------
            ' translate charids into fieldnames
            '------------------------------------------------------------------------------------------------------------------------
            For iKeyFigs As Integer = 0 To xKeyFigs.Count - 1
                ' Key figure ids become field names here. UpdateData and AdjustData build their
                ' column and parameter names from these translated names.
                xKeyFigs(iKeyFigs) = m_Parent.FieldTranslate(xKeyFigs(iKeyFigs), True)
            Next
            ' Only the fixed values and element 0 of each dimension char get a translated CharId.
            ' WriteData and UpdateData take field names only from aFixed and from aXDim(i)(0) and
            ' aYDim(i)(0).
            For Each xFix As CharVal In xFixed
                xFix.TranslateCharId(m_Parent)
            Next
            For iDim As Integer = 0 To xXDim.Count - 1
                xXDim(iDim)(0).TranslateCharId(m_Parent)
            Next
            For iDim As Integer = 0 To xYDim.Count - 1
                xYDim(iDim)(0).TranslateCharId(m_Parent)
            Next

            '------------------------------------------------------------------------------------------------------------------------
            ' Check Decimalplaces (Units)
            '------------------------------------------------------------------------------------------------------------------------
            MyGlobals.ProfileStart(49)
            Try
                ' ComputeUnitMatrix receives fixed values and dimensions whose CharIds are already
                ' translated.
                CheckUnits(xFixed, xXDim, xYDim, aData)
            Catch ex As CSAPConsAccessException
                ' A CheckUnits ERR_UPDATE error becomes a global message and clears m_Success, which
                ' later skips the slice postprocessing; the data is still written. Other codes go
                ' to the outer handler.
                If ex.ErrorCode = ERR_UPDATE Then
                    m_Result.Messages.Add(New CMessageInfo With { _
                        .Row = -1, _
                        .Column = -1, _
                        .Message = m_Parent.R3Message(ex.MessageID, ex.Parameter), _
                        .MessageType = MessageType.Error _
                    })
                    m_Success = False
                Else
                    Throw
                End If
            End Try
            MyGlobals.ProfileStop(49)

            '-----------------------------------------------------------------------------------------------------------------------
            ' write data into gaxl_filc_db
            '-----------------------------------------------------------------------------------------------------------------------
            MyGlobals.ProfileStart(45)
            ' Fills GAXL_FILC_DB and runs the transform chain in one transaction. Any exception is
            ' rethrown after a rollback and ends Load in the outer Catch.
            WriteData(xFixed, xXDim, xYDim, aData)
            MyGlobals.ProfileStop(45)

            '-----------------------------------------------------------------------------------------------------------------------
            ' adjust signs (if necessary) and merge data in gaxl_filc with gaxl_data
            '-----------------------------------------------------------------------------------------------------------------------
            MyGlobals.ProfileStop(MyGlobals.Profile.SetData)
            ' With simulation, an outer transaction is opened here and rolled back in the Finally
            ' below. It encloses AdjustData, UpdateData and validation.
            If aSimulate Then
                m_Parent.BeginTrans()
            End If

            Try
                ' AdjustData runs in every mode that reaches this point.
                AdjustData(xFixed, xKeyFigs, aSignHandling)

                '-------------------------------------------------------------------------------------------------------------
                ' Validation and simulation
                '-------------------------------------------------------------------------------------------------------------
                If Not aSimulate OrElse aValidation Then
                    ' Not simulating: UpdateData runs. Simulating with validation: UpdateData runs
                    ' and is then rolled back. Simulating without validation: only AdjustData runs
                    ' before the rollback.
                    UpdateData(xFixed, xKeyFigs)
                End If

                'at this stage of validation, there is no messages,
                'because of aKeyFigs.Count = 0, but measures with a value of type NVAL are delivered.
                'Only for measures with a valuetype of VOLU validation rules 10 and 15 (and outrule 20) are tested.
                'Validation rules 10 and 15 calculate the unit
                'depending on the measure description (CADF) and on F4 (CADI) and (OCUR).
                'They also check if conversion is possible.
                '
                'This seems to be the cause for error messages in ZOO_INTEGRATION tests.
                '
                'UpdateData with aKeyFigs generates a statement where only those measures,
                'that have a value, are delivered. In this condition aKeyFigs is used.
                'So, if aKeyFigs.Count = 0 no measures are delivered and validation doesn't come up with error messages.
                '
                'In the old version of GAXL most of the volume measures are converted with value = 0.
                'We tried to adjust this special conversion, because it is a non standard program for conversion of KF.
                'A program for the conversion of KF wasn't liked. (Validation runs more conversions than these specials.)
                '
                'In SetData VbkasGL reacts on empty value in case of OCUR or F4 with an error message and deletes the record
                'Simulation in version 4 leaves the values in the data unconverted instead.

                '-------------------------------------------------------------------------------------------------------------
                ' aggregate (AT-level-interdependencies)
                '-------------------------------------------------------------------------------------------------------------
                MyGlobals.ProfileStart(41)

                MyGlobals.ProfileStop(41)
                ' VALIDATION
                ' : The validation-part shall stay here, since there my be validation rules that can correct the contents of already set fields
                ' VALIDATION
                If aValidation Then
                    ' Validation appends to the same message list, so its messages follow those of
                    ' the write steps. It gets aDB, which m_DB equals by now.
                    With New Validation(m_Parent, aDB)
                        .validate(m_Result.Messages, True)
                    End With
                End If
            Finally
                If aSimulate Then
                    m_Parent.Rollback()
                End If
            End Try

            ' Lists every message collected by all steps, with its row, column and type.
            If GAXL.m_Logger.IsDebugEnabled Then
                GAXL.m_Logger.Debug("SetData created " & m_Result.Messages.Count & " messages.")
                For Each xMsg As CMessageInfo In m_Result.Messages
                    GAXL.m_Logger.Debug( _
                        xMsg.Row & ", " & _
                        xMsg.Column & ", " & _
                        xMsg.MessageType.ToString & ": " & _
                        xMsg.Message _
                    )
                Next
            End If
            MyGlobals.ProfileStop(xStartSetData)
            MyGlobals.ProfilePrint()
        Catch ex As CSAPConsAccessException
            ' ProcessError turns a CSAPConsAccessException into the exception text. Any other
            ' exception keeps its own Message. Messages collected before the exception stay in
            ' m_Result in both cases.
            If GAXL.m_Logger.IsErrorEnabled Then
                GAXL.m_Logger.Error("Exception in method CSetData.Load: ", ex)
            End If
            m_Result.Exception = m_Parent.ProcessError(ex)
            m_Success = False
        Catch ex As Exception
            If GAXL.m_Logger.IsErrorEnabled Then
                GAXL.m_Logger.Error("Exception in method CSetData.Load: ", ex)
            End If
            m_Result.Exception = ex.Message
            m_Success = False
        Finally
            ' Runs on every path out of the Try, including the early return after a failing fixed
            ' value.
            MyGlobals.ProfileStop(xStartSetData)
            MyGlobals.ProfilePrint()
        End Try
    End Sub

    '****************************************************************************************************************************
    '* Copy the vectors from IEnumerable(of CVector) to xFixed, xXDim and xYDim.
    '***************************************************************************************************************************/
    Private Sub CopyVectors( _
            ByVal aVectors As IEnumerable(Of CVector), _
            ByVal aXDim As CharValDimension, _
            ByVal aYDim As CharValDimension, _
            ByVal aFixed As IList(Of CharVal), _
            ByVal aKeyFigures As IList(Of String))

        If aVectors Is Nothing Then Throw New ArgumentNullException("aVectors", "Parameter aVectors is nothing.")
        If aXDim Is Nothing Then Throw New ArgumentNullException("aXDim", "Parameter aXDim is nothing.")
        If aYDim Is Nothing Then Throw New ArgumentNullException("aYDim", "Parameter aYDim is nothing.")
        If aFixed Is Nothing Then Throw New ArgumentNullException("aFixed", "Parameter aFixed is nothing.")
        If aKeyFigures Is Nothing Then Throw New ArgumentNullException("aKeyFig", "Parameter aKeyFig is nothing.")

        ' The output collections are emptied first, so they hold only this call's vectors.
        aXDim.Clear()
        aYDim.Clear()
        aFixed.Clear()
        aKeyFigures.Clear()

        ' xKeyFig collects every KEYFIG value from all three directions. Only the values that
        ' KeyFigure accepts reach aKeyFigures at the end.
        Dim xKeyFig As New CListAsSet
        Dim xIsBreakdown As Boolean
        Dim xXDimCharIds As New CListAsSet
        Dim xYDimCharIds As New CListAsSet
        Dim xXDimSize As Integer = 0   'number of vectors
        Dim xYDimSize As Integer = 0
        Dim xXDimLastCharId As String = String.Empty
        Dim xYDimLastCharId As String = String.Empty

        '------------------------------------------------------------------------------------------------------------------------
        ' Set dimension, because I don't want to use List(Of) for performance reasons 
        '   (throughput 72% better using arrays than List(Of))
        '------------------------------------------------------------------------------------------------------------------------
        For Each xVector As CVector In aVectors
            ' First pass: count the vectors per direction and collect the char ids. A char id is
            ' added only when it differs from the previous vector of the same direction, so the
            ' vectors of one char must be contiguous. Each vector's char id also goes through
            ' IsValidCharacteristic.
            m_Parent.IsValidCharacteristic(xVector.CharId)

            Select Case xVector.Direction
                Case DirectionType.InHead
                    If String.Compare(xXDimLastCharId, xVector.CharId, StringComparison.InvariantCulture) <> 0 Then
                        xXDimCharIds.Add(xVector.CharId)
                        xXDimLastCharId = xVector.CharId
                    End If
                    xXDimSize += 1
                Case DirectionType.InItem
                    If String.Compare(xYDimLastCharId, xVector.CharId, StringComparison.InvariantCulture) <> 0 Then
                        xYDimCharIds.Add(xVector.CharId)
                        xYDimLastCharId = xVector.CharId
                    End If
                    xYDimSize += 1
            End Select
        Next

        'number of values per characteristic
        xXDimSize = CInt(xXDimSize / xXDimCharIds.Count)
        xYDimSize = CInt(xYDimSize / xYDimCharIds.Count)

        ' Floating-point division followed by CInt gives the element count per char. Example:
        ' InHead vectors A,A,A,B,B,B give ids A,B and 6 vectors, so each X char gets 6 / 2 = 3
        ' columns. Each char of a direction is expected to have the same number of vectors. Both
        ' dimensions are sized before the second pass fills them by index.
        aXDim.SetDimensions(xXDimCharIds, xXDimSize)
        aYDim.SetDimensions(xYDimCharIds, xYDimSize)
        ' The counters and last ids are reset because the second pass reuses them as the element
        ' index within the current char.
        xXDimSize = 0
        xYDimSize = 0
        xXDimLastCharId = String.Empty
        xYDimLastCharId = String.Empty

        For Each xVector As CVector In aVectors
            Select Case xVector.Direction
                Case DirectionType.Fixed  'We need the fixed values.
                    ' Fixed vectors have no Ignore handling and no flag is set here.
                    Dim xCharVal As New CharVal(xVector.CharId)
                    If String.Compare(xVector.CharId, "KEYFIG", StringComparison.InvariantCulture) = 0 Then
                        xKeyFig.Add(xVector.ValueId)
                    End If

                    xIsBreakdown = False
                    'For the current char_id get the definition from the BasicAspect and determine xIsBreakdown.
                    Dim xCharDefinition As CAspectDefinition.CCharDefinitionAccess = _
                        m_Parent.CAspectDefinition.GetAspectDefinition(xVector.CharId, True)
                    If xCharDefinition IsNot Nothing Then
                        xIsBreakdown = xCharDefinition.IsBreakdown
                    End If

                    ' An empty value of a breakdown char becomes "NNNN". For breakdown chars Check
                    ' returns Ok on "NNNN" without the set lookup.
                    xCharVal.ValueId = xVector.ValueId
                    If xIsBreakdown AndAlso String.IsNullOrEmpty(xCharVal.ValueId) Then
                        xCharVal.ValueId = "NNNN"
                    End If

                    xCharVal.IsNode = xVector.IsNode
                    xCharVal.HierarchyId = xVector.HierId

                    aFixed.Add(xCharVal)

                Case DirectionType.InHead  'We need the X-values. They change the value over the loop.
                    ' When the char id changes, the element index restarts at 0 and the breakdown
                    ' flag is looked up once for the new char.
                    If String.Compare(xXDimLastCharId, xVector.CharId, StringComparison.InvariantCulture) <> 0 Then
                        xXDimLastCharId = xVector.CharId
                        xXDimSize = 0
                        xIsBreakdown = False

                        Dim xCharDefinition As CAspectDefinition.CCharDefinitionAccess = _
                            m_Parent.CAspectDefinition.GetAspectDefinition(xXDimLastCharId, True)
                        If xCharDefinition IsNot Nothing Then
                            xIsBreakdown = xCharDefinition.IsBreakdown
                        End If
                    End If

                    If String.Compare(xVector.CharId, "KEYFIG", StringComparison.InvariantCulture) = 0 Then
                        xKeyFig.Add(xVector.ValueId)
                    End If

                    Dim xCharVal As New CharVal(xVector.CharId)
                    ' An ignored vector gets FlagChar Ignore and no ValueId. Load skips it in its
                    ' checks, and WriteData neither writes nor reports its cells. For a breakdown
                    ' char the missing value still becomes "NNNN" below.
                    If xVector.CanIgnore Then
                        xCharVal.FlagChar = MyGlobals.FlagCharType.Ignore
                    Else
                        xCharVal.FlagChar = MyGlobals.FlagCharType.Ok
                        xCharVal.ValueId = xVector.ValueId
                    End If

                    If xIsBreakdown AndAlso String.IsNullOrEmpty(xCharVal.ValueId) Then
                        xCharVal.ValueId = "NNNN"
                    End If
                    xCharVal.IsNode = xVector.IsNode
                    xCharVal.HierarchyId = xVector.HierId
                    xCharVal.ParentCharId = xVector.ParentCharId

                    ' The element index is the column number that CDataInstance.Column later
                    ' addresses in WriteData and CheckUnits.
                    aXDim.SetCharVal(xCharVal, xXDimSize)
                    xXDimSize += 1

                Case DirectionType.InItem
                    ' Same handling as InHead, for rows. The element index is the row number that
                    ' CDataInstance.Row addresses.
                    If String.Compare(xYDimLastCharId, xVector.CharId, StringComparison.InvariantCulture) <> 0 Then
                        xYDimLastCharId = xVector.CharId
                        xYDimSize = 0
                        xIsBreakdown = False

                        Dim xCharDefinition As CAspectDefinition.CCharDefinitionAccess = _
                            m_Parent.CAspectDefinition.GetAspectDefinition(xYDimLastCharId, True)
                        If xCharDefinition IsNot Nothing Then
                            xIsBreakdown = xCharDefinition.IsBreakdown
                        End If
                    End If

                    If String.Compare(xVector.CharId, "KEYFIG", StringComparison.InvariantCulture) = 0 Then
                        xKeyFig.Add(xVector.ValueId)
                    End If

                    Dim xCharVal As New CharVal(xVector.CharId)
                    If xVector.CanIgnore Then
                        xCharVal.FlagChar = MyGlobals.FlagCharType.Ignore
                    Else
                        xCharVal.FlagChar = MyGlobals.FlagCharType.Ok
                        xCharVal.ValueId = xVector.ValueId
                    End If

                    If xIsBreakdown AndAlso String.IsNullOrEmpty(xCharVal.ValueId) Then
                        xCharVal.ValueId = "NNNN"
                    End If
                    xCharVal.IsNode = xVector.IsNode
                    xCharVal.HierarchyId = xVector.HierId
                    xCharVal.ParentCharId = xVector.ParentCharId

                    aYDim.SetCharVal(xCharVal, xYDimSize)
                    xYDimSize += 1
            End Select
        Next

        ' A value for which KeyFigure throws is dropped without a message. The value stays in the
        ' vectors, so WriteData can still use it to choose a field.
        For Each xKF As String In xKeyFig
            Try
                Dim xKeyFigure = m_Parent.KeyFigure(xKF)
                aKeyFigures.Add(xKF)
            Catch ex As Exception
            End Try
        Next
    End Sub

    '****************************************************************************************************************************
    '* Check decimalplaces(units). Decreases data value, if necessary.
    '***************************************************************************************************************************/
    Private Sub CheckUnits( _
            ByVal aFixed As IEnumerable(Of CharVal), _
            ByVal aXDim As CharValDimension, _
            ByVal aYDim As CharValDimension, _
            ByVal aData As IEnumerable(Of CDataInstance))

        If aFixed Is Nothing Then Throw New ArgumentNullException("aFixed", "Parameter aFixed is nothing")
        If aXDim Is Nothing Then Throw New ArgumentNullException("aXDim", "Parameter aXDim is nothing")
        If aYDim Is Nothing Then Throw New ArgumentNullException("aYDim", "Parameter aYDim is nothing")
        If aData Is Nothing Then Throw New ArgumentNullException("aData", "Parameter aData is nothing")

        ' For each cell, ComputeUnitMatrix gives the unit and GetDecimals gives its allowed
        ' decimals. If the cell has more places, Value is cut to one extra digit, rounded half up
        ' and gets the allowed place count. An error ZDE is added, yet WriteData still writes the
        ' adjusted value. Example: Value 12345 with 3 places (12.345) and 2 allowed gives xLen = 5
        ' - 3 + 2 = 4. Then 12345 / 10 + 0.5 = 1235, so Value becomes 1235 with 2 places (12.35).
        For Each xDataInstance As CDataInstance In aData
            Dim xUnit As String = m_Parent.ComputeUnitMatrix(aFixed, aXDim, aYDim, xDataInstance.Column, xDataInstance.Row)
            Dim xDecimals As Integer = m_Parent.GetDecimals(xUnit)
            If xDecimals < xDataInstance.DecimalPlaces Then
                ' xUnit now holds the digits of the scaled integer.
                xUnit = xDataInstance.Value.ToString(System.Globalization.CultureInfo.InvariantCulture)
                Dim xLen As Integer = xUnit.Length - xDataInstance.DecimalPlaces + xDecimals
                ' A negative xLen means every digit lies past the allowed places. Value becomes 0
                ' and DecimalPlaces stays as it was. Example: Value 5 with 3 places and 0 allowed
                ' gives xLen = 1 - 3 + 0 = -2, so the result is 0.
                If xLen < 0 Then
                    xDataInstance.Value = 0
                Else
                    ' Keeps xLen + 1 leading characters, one digit more than allowed, for the
                    ' rounding. Example: Value 500 with 3 places and 0 allowed gives xLen 0 and
                    ' copy "5", and 0.5 + 0.5 rounds to 1.
                    Dim xCopy As String = xUnit.Substring(0, xLen + 1)
                    xDataInstance.Value = CLng((CDbl(xCopy) / 10) + 0.5)
                    xDataInstance.DecimalPlaces = xDecimals
                End If
                m_Result.Messages.Add(New CMessageInfo With { _
                    .Row = xDataInstance.Row, _
                    .Column = xDataInstance.Column, _
                    .Message = m_Parent.R3Message("ZDE"), _
                    .MessageType = MessageType.Error _
                })
            End If
        Next
    End Sub

    '----------------------------------------------------------------------------------------------------------------------------
    ' Updates gaxl_data with the measure-part of from gaxl_filc matching the fixedpart of gaxl_filc.
    Private Sub UpdateData( _
            ByVal aFixed As IEnumerable(Of CharVal), _
            ByVal aKeyFigs As IEnumerable(Of String))

        If aFixed Is Nothing Then Throw New ArgumentNullException("aFixed", "Parameter aFixed is nothing")
        If aKeyFigs Is Nothing Then Throw New ArgumentNullException("aKeyFigs", "Parameter aKeyFigs is nothing")

        'prepare query gaxl_update_sum:
        Dim xSum As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

        '--- where part 1: none
        '--- where part 2: values that should not be updated
        Static kfNotNullStr As New System.Text.StringBuilder
        Static whereStr As New System.Text.StringBuilder
        Static groupByFields As New StringBuilder
        Static breakdownStr As New StringBuilder
        Static selectFields As New StringBuilder
        Static insertFields As New StringBuilder
        ' These Static builders belong to this instance and survive between calls. They are
        ' emptied here so nothing from an earlier statement leaks into this one.
        kfNotNullStr.Clear()
        whereStr.Clear()
        groupByFields.Clear()
        breakdownStr.Clear()
        selectFields.Clear()
        insertFields.Clear()

        Dim xColumn As String

        For Each xAd As CAspectDefinition.CCharDefinitionAccess In m_Parent.CAspectDefinition.AspectDefinitions
            ' Columns come from every aspect definition except KEYFIG, in definition order. A char
            ' that translates to no field name is left out of the statement.
            If String.Compare(xAd.CharId, "KEYFIG", StringComparison.InvariantCulture) <> 0 Then
                xColumn = m_Parent.FieldTranslate(xAd.CharId, False)

                If Not String.IsNullOrEmpty(xColumn) Then
                    ' Breakdown fields are selected as empty strings and left out of the group by,
                    ' so all breakdown rows of one group collapse into one summed row. Rows with
                    ' "XXXX" in a breakdown field are excluded. breakdownStr keeps a row only if at
                    ' least one breakdown field is not "NNNN".
                    If xAd.IsBreakdown Then
                        If whereStr.Length > 0 Then whereStr.Append(" AND ")
                        whereStr.AppendFormat("[{0}] <> ""XXXX""", xColumn)

                        If breakdownStr.Length > 0 Then breakdownStr.Append(" OR ")
                        breakdownStr.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "[{0}] <> ""NNNN""", xColumn)

                        If insertFields.Length > 0 Then insertFields.Append(",")
                        If selectFields.Length > 0 Then selectFields.Append(",")
                        insertFields.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "[{0}]", xColumn)
                        selectFields.Append("""""")

                    Else
                        If selectFields.Length > 0 Then selectFields.Append(",")
                        If insertFields.Length > 0 Then insertFields.Append(",")
                        selectFields.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "iif([{0}] is Null, """", [{0}])", xColumn)
                        insertFields.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "[{0}]", xColumn)

                        If groupByFields.Length > 0 Then groupByFields.Append(", ")
                        groupByFields.AppendFormat("[{0}]", xColumn)

                        ' A non-breakdown column is grouped. If a fixed value has the same field
                        ' name, the column is also restricted to that value, with quotes doubled.
                        ' The names match because Load translated the fixed CharIds before this
                        ' call. SingleOrDefault requires at most one fixed value per field name.
                        Dim xPartnerCharVal As CharVal = aFixed.SingleOrDefault(Function(x As CharVal) String.Compare(x.CharId, xColumn, StringComparison.InvariantCulture) = 0)
                        If xPartnerCharVal IsNot Nothing Then
                            If whereStr.Length > 0 Then whereStr.Append(" AND ")
                            whereStr.AppendFormat("[{0}] = ""{1}""", xPartnerCharVal.CharId, Replace(xPartnerCharVal.ValueId, """", """"""))
                        End If
                    End If
                End If
            End If
        Next

        For Each xKF As String In aKeyFigs
            ' Each key figure is inserted as its sum. kfNotNullStr keeps only rows where at least
            ' one key figure is not Null.
            If selectFields.Length > 0 Then selectFields.Append(",")
            If insertFields.Length > 0 Then insertFields.Append(",")
            If kfNotNullStr.Length > 0 Then kfNotNullStr.Append(" OR ")

            insertFields.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "[{0}]", xKF)
            selectFields.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "sum([{0}])", xKF)
            kfNotNullStr.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "(not [{0}] is Null)", xKF)
        Next

        ' The key figure condition is always the last term of the where clause.
        If whereStr.Length > 0 Then whereStr.Append(" AND ")
        whereStr.AppendFormat("({0})", kfNotNullStr.ToString)

        ' The sum-to-do snapshot is opened before the first transaction and read in the second
        ' phase. If the query is missing, only a global message is added and no sum rows are
        ' executed.
        Dim xOpenedQuery As Microsoft.Office.Interop.Access.Dao.QueryDef = MyGlobals.OpenQuery("GAXL_UPDATE_SUM_TODO", m_DB)
        If xOpenedQuery Is Nothing Then
            m_Result.Messages.Add(New CMessageInfo With { _
                .Row = -1, _
                .Column = -1, _
                .Message = m_Parent.R3Message("ZDB", "UPDATE SUMITEMS"), _
                .MessageType = MessageType.Error _
            })
        Else
            xSum = xOpenedQuery.OpenRecordset(Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenSnapshot)
        End If

        'prepare query gaxl_update.
        Dim xSQL As String = "insert into GAXL_UPDATE (" & _
            insertFields.ToString & ") select " & selectFields.ToString & " from GAXL_FILC_DB where " & _
            whereStr.ToString & " and (" & breakdownStr.ToString & ") group by " & groupByFields.ToString

        ' Example of the statement built above, for a plain char A with fixed value "X1", a
        ' breakdown char B and key figures K1 and K2: insert into GAXL_UPDATE ([A],[B],[K1],[K2])
        ' select iif([A] is Null, "", [A]),"",sum([K1]),sum([K2]) from GAXL_FILC_DB where [A] =
        ' "X1" AND [B] <> "XXXX" AND ((not [K1] is Null) OR (not [K2] is Null)) and ([B] <>
        ' "NNNN") group by [A].
        If GAXL.m_Logger.IsDebugEnabled Then
            GAXL.m_Logger.Debug("******************BREAKDOWNS***********************************")
            GAXL.m_Logger.Debug("GAXL.CSetDatat.UpdateData SQLstatement: " + xSQL)
        End If
        '----------------------------------------------------------------------------------------------------------------------------
        ' Inserts the distinct records from gaxl_filc - using the set-ids instead of truncating.
        '----------------------------------------------------------------------------------------------------------------------------
        m_Parent.BeginTrans()
        ' Phase one: empty GAXL_UPDATE, fill it with the summed rows, then hand it to
        ' GAXL_UPDATE_COPY. The Finally commits even when a statement throws, and that exception
        ' still leaves UpdateData.
        MyGlobals.ProfileStart(3)
        Try
            m_DB.Execute("delete * from GAXL_UPDATE")
            m_DB.Execute(xSQL)
            If GAXL.m_Logger.IsDebugEnabled Then
                MyGlobals.TraceRS(m_DB.OpenRecordset("GAXL_UPDATE"), GAXL.m_Logger)
                GAXL.m_Logger.Debug("***************************************************************")
            End If

            Dim xQuery As Microsoft.Office.Interop.Access.Dao.QueryDef = MyGlobals.OpenQuery("GAXL_UPDATE_COPY", m_DB)
            If xQuery Is Nothing Then
                m_Result.Messages.Add(New CMessageInfo With { _
                    .Row = -1, _
                    .Column = -1, _
                    .Message = m_Parent.R3Message("ZDB", "UPDATE COPY"), _
                    .MessageType = MessageType.Error _
                })
            Else
                ' Every parameter of the copy query starts False, then [P<keyfig>] is set True for
                ' each key figure of this call. Example: key figures K1 and K2 set [PK1] and [PK2]
                ' to True and leave any other parameter False.
                If xQuery.Parameters.Count Then
                    For Each xImp As Microsoft.Office.Interop.Access.Dao.Parameter In xQuery.Parameters
                        xImp.Value = False
                    Next
                    For Each xKF As String In aKeyFigs
                        xQuery.Parameters("[P" & xKF & "]").Value = True
                    Next
                End If
                Try
                    xQuery.Execute(Microsoft.Office.Interop.Access.Dao.RecordsetOptionEnum.dbFailOnError)
                Catch ex As Exception
                    m_Result.Messages.Add(New CMessageInfo With { _
                        .Row = -1, _
                        .Column = -1, _
                        .Message = m_Parent.R3Message("ZDB", "UPDATE COPY"), _
                        .MessageType = MessageType.Error _
                    })
                End Try
            End If
        Finally
            m_Parent.CommitTrans()
            MyGlobals.ProfileStop(3)
        End Try

        '----------------------------------------------------------------------------------------------------------------------------
        ' Sum up child-items into the hir tregger 
        '----------------------------------------------------------------------------------------------------------------------------
        MyGlobals.ProfileStart(4)
        ' Phase two empties GAXL_UPDATE again, so the second copy sees only the rows from the sum
        ' snapshot. Each snapshot row fills the parameters of GAXL_UPDATE_SUM's SQL through
        ' ReplaceParameterSQLAll. A failing row adds a message and the loop moves on to the next
        ' row.
        m_Parent.BeginTrans()
        Try
            m_DB.Execute("delete * from GAXL_UPDATE")
            If xSum IsNot Nothing Then
                xOpenedQuery = MyGlobals.OpenQuery("GAXL_UPDATE_SUM", m_DB)
                Do Until xSum.EOF
                    Try
                        m_DB.Execute(MyGlobals.ReplaceParameterSQLAll(xSum, xOpenedQuery.SQL))
                    Catch ex As Exception
                        m_Result.Messages.Add(New CMessageInfo With { _
                            .Row = -1, _
                            .Column = -1, _
                            .Message = m_Parent.R3Message("ZDB", "UPDATE SUM: " + ex.Message), _
                            .MessageType = MessageType.Error _
                        })
                    End Try
                    xSum.MoveNext()
                Loop
                xSum.Close()
            End If

            Dim xQuery As Microsoft.Office.Interop.Access.Dao.QueryDef = MyGlobals.OpenQuery("GAXL_UPDATE_COPY", m_DB)
            If xQuery Is Nothing Then
                m_Result.Messages.Add(New CMessageInfo With { _
                        .Row = -1, _
                        .Column = -1, _
                        .Message = m_Parent.R3Message("ZDB", "UPDATE COPY"), _
                        .MessageType = MessageType.Error _
                })
            Else
                If xQuery.Parameters.Count Then
                    For Each xImp As Microsoft.Office.Interop.Access.Dao.Parameter In xQuery.Parameters
                        xImp.Value = False
                    Next
                    For Each xKF As String In aKeyFigs
                        xQuery.Parameters("[P" & xKF & "]").Value = True
                    Next
                End If
                Try
                    xQuery.Execute(Microsoft.Office.Interop.Access.Dao.RecordsetOptionEnum.dbFailOnError)
                Catch ex As Exception
                    m_Result.Messages.Add(New CMessageInfo With { _
                        .Row = -1, _
                        .Column = -1, _
                        .Message = m_Parent.R3Message("ZDB", "UPDATE COPY: " + ex.Message), _
                        .MessageType = MessageType.Error _
                    })
                End Try
            End If

            If GAXL.m_Logger.IsDebugEnabled Then
                GAXL.m_Logger.Debug("************ Sumitems *********************************************")
                MyGlobals.TraceRS(m_DB.OpenRecordset("GAXL_UPDATE"), GAXL.m_Logger)
                GAXL.m_Logger.Debug("*******************************************************************")
            End If
        Finally
            m_Parent.CommitTrans()
            MyGlobals.ProfileStop(4)
        End Try
        '----------------------------------------------------------------------------------------------------------------------------
        ' Fill gaxl_postprocess 
        '----------------------------------------------------------------------------------------------------------------------------
        MyGlobals.ProfileStart(2)
        ' Runs after both phases are committed. If m_Success is already false, it only adds the
        ' ZNW message.
        PostprocessDataSlice()
        MyGlobals.ProfileStop(2)

    End Sub

    '****************************************************************************************************************************
    '* execute all GAXL_GENERATE queries
    '***************************************************************************************************************************/
    Private Sub GenerateData()
        ' Each row of GAXL_GENERATE_TODO gets its own transaction. Within it, GAXL_GENERATE_0, _1,
        ' ... run with that row as parameters until no next query exists or one fails. A failure
        ' ends the row's chain with an error built from the row and program text ZNG. Otherwise a
        ' success message from ZGE is added. The transaction is committed in both cases, and
        ' m_Success is not changed here. Nothing happens when the to-do query is missing.
        Dim xNUMC As Integer = 0
        Dim xRetCode As Boolean = False

        Dim xDYNPROAccess As Microsoft.Office.Interop.Access.Dao.QueryDef = MyGlobals.OpenQuery("GAXL_GENERATE_TODO", m_DB)

        If xDYNPROAccess IsNot Nothing Then
            Dim xDYNPRORSAccess As Microsoft.Office.Interop.Access.Dao.Recordset = xDYNPROAccess.OpenRecordset
            Dim xD020SAccess As Microsoft.Office.Interop.Access.Dao.QueryDef

            Do Until xDYNPRORSAccess.EOF
                m_Parent.BeginTrans()
                Try
                    xRetCode = False
                    ' Reset for every to-do row, so each row runs the chain from query 0 and
                    ' starts with no failure.
                    xNUMC = 0

                    Do
                        '------------------------------------------------------------------------------------
                        '****  IMPORT-Parameter :  Nummer aus TODO-Tabelle                               ****
                        '------------------------------------------------------------------------------------
                        Try
                            ' An exception from OpenQuery and a Nothing result are treated the
                            ' same way: the chain ends.
                            xD020SAccess = MyGlobals.OpenQuery("GAXL_GENERATE_" & xNUMC, m_DB)
                        Catch ex As Exception
                            xD020SAccess = Nothing
                        End Try
                        If xD020SAccess Is Nothing Then Exit Do

                        MyGlobals.ReplaceParameterQuery(xD020SAccess, xDYNPRORSAccess)
                        Try
                            xD020SAccess.Execute(Microsoft.Office.Interop.Access.Dao.RecordsetOptionEnum.dbFailOnError)
                        Catch ex As Exception
                            xRetCode = True
                            Exit Do
                        End Try
                        xNUMC += 1
                    Loop Until xDYNPROAccess Is Nothing

                    If xRetCode Then
                        m_Result.Messages.Add(New CMessageInfo With { _
                            .Row = -1, _
                            .Column = -1, _
                            .Message = MyGlobals.R3Message(xDYNPRORSAccess, m_Parent.GetProgramText("ZNG")), _
                            .MessageType = MessageType.Error _
                        })
                    Else
                        m_Result.Messages.Add(New CMessageInfo With { _
                            .Row = -1, _
                            .Column = -1, _
                            .Message = MyGlobals.R3Message(xDYNPRORSAccess, m_Parent.GetProgramText("ZGE")), _
                            .MessageType = MessageType.Success _
                        })
                    End If
                Finally
                    m_Parent.CommitTrans()
                End Try
                xDYNPRORSAccess.MoveNext()
            Loop
            xDYNPRORSAccess.Close()
        End If
    End Sub

    '****************************************************************************************************************************
    '*  Check data (set eyefields of gaxl_data_access, if necessary)
    '***************************************************************************************************************************/
    Private Sub CheckData()
        ' Runs GAXL_CHECK_0, _1, ... in one transaction until a number has no query. A failing
        ' query adds an error and clears m_Success, and the chain goes on with the next number.
        ' The loop ends through Exit Sub, and the Finally still commits.
        Dim xNUMC As Integer = 0
        Dim xD020SAccess As Microsoft.Office.Interop.Access.Dao.QueryDef

        m_Parent.BeginTrans()
        Try
            '-------------------------------------------------------------------------------
            ' Peform module entry
            '-------------------------------------------------------------------------------

            Do
                '------------------------------------------------------------------------------------
                '****  IMPORT-Parameter :  Nummer aus TODO-Tabelle                               ****
                '------------------------------------------------------------------------------------
                Try
                    ' The profiling slot is offset by the query number.
                    xD020SAccess = MyGlobals.OpenQuery("GAXL_CHECK_" & xNUMC, m_DB)
                Catch ex As Exception
                    xD020SAccess = Nothing
                End Try
                If xD020SAccess Is Nothing Then Exit Sub
                MyGlobals.ProfileStart(10 + xNUMC)
                Try
                    xD020SAccess.Execute(Microsoft.Office.Interop.Access.Dao.RecordsetOptionEnum.dbFailOnError)
                Catch ex As Exception
                    m_Result.Messages.Add(New CMessageInfo With { _
                        .Row = -1, _
                        .Column = -1, _
                        .Message = m_Parent.R3Message("ZDB", "CHECK #" & xNUMC & ": " & ex.Message), _
                        .MessageType = MessageType.Error _
                    })
                    m_Success = False
                End Try
                MyGlobals.ProfileStop(10 + xNUMC)
                xNUMC += 1
            Loop Until xD020SAccess Is Nothing

            '*  Endeverarbeitung
            '  --- Endeverarbeitung
        Finally
            m_Parent.CommitTrans()
        End Try
    End Sub

    '****************************************************************************************************************************
    '*  Fill gaxl_get and gaxl_get_hier_parent
    '***************************************************************************************************************************/
    Private Sub PrepareDataSlice()
        ' Same chain pattern as CheckData, over GAXL_SLICE_GET_n. AdjustData runs it first, and it
        ' commits on its own even when a query failed.
        Dim xNUMC As Integer = 0
        Dim xD020SAccess As Microsoft.Office.Interop.Access.Dao.QueryDef

        m_Parent.BeginTrans()
        Try
            '-------------------------------------------------------------------------------
            ' Peform module entry
            '-------------------------------------------------------------------------------

            Do
                '------------------------------------------------------------------------------------
                '****  IMPORT-Parameter :  Nummer aus TODO-Tabelle                               ****
                '------------------------------------------------------------------------------------
                Try
                    xD020SAccess = MyGlobals.OpenQuery("GAXL_SLICE_GET_" & xNUMC, m_DB)
                Catch ex As Exception
                    xD020SAccess = Nothing
                End Try
                If xD020SAccess Is Nothing Then Exit Sub
                MyGlobals.ProfileStart(30 + xNUMC)
                Try
                    xD020SAccess.Execute(Microsoft.Office.Interop.Access.Dao.RecordsetOptionEnum.dbFailOnError)
                Catch ex As Exception
                    m_Result.Messages.Add(New CMessageInfo With { _
                        .Row = -1, _
                        .Column = -1, _
                        .Message = m_Parent.R3Message("ZDB", "SLICE GET #" & xNUMC & ": " & ex.Message), _
                        .MessageType = MessageType.Error _
                    })
                    m_Success = False
                End Try
                MyGlobals.ProfileStop(30 + xNUMC)
                xNUMC += 1
            Loop Until xD020SAccess Is Nothing

            '  Endeverarbeitung
            ' --- Endeverarbeitung
        Finally
            m_Parent.CommitTrans()
        End Try
    End Sub

    '****************************************************************************************************************************
    '*  Fill gaxl_slice_put
    '***************************************************************************************************************************/
    Private Sub PostprocessDataSlice()
        ' Runs the GAXL_SLICE_PUT_n chain only while m_Success is true, in its own transaction.
        ' The transaction is committed when every query succeeded and rolled back when one failed.
        Dim xNUMC As Integer = 0
        Dim xD020SAccess As Microsoft.Office.Interop.Access.Dao.QueryDef

        If m_Success Then
            m_Parent.BeginTrans()

            Do
                '------------------------------------------------------------------------------------
                '****  IMPORT-Parameter :  Nummer aus TODO-Tabelle                               ****
                '------------------------------------------------------------------------------------
                Try
                    xD020SAccess = MyGlobals.OpenQuery("GAXL_SLICE_PUT_" & xNUMC, m_DB)
                Catch ex As Exception
                    xD020SAccess = Nothing
                End Try
                If xD020SAccess Is Nothing Then Exit Do
                MyGlobals.ProfileStart(36 + xNUMC)
                Try
                    xD020SAccess.Execute(Microsoft.Office.Interop.Access.Dao.RecordsetOptionEnum.dbFailOnError)
                Catch ex As Exception
                    m_Result.Messages.Add(New CMessageInfo With { _
                        .Row = -1, _
                        .Column = -1, _
                        .Message = m_Parent.R3Message("ZDB", "SLICE PUT #" & xNUMC & ": " & ex.Message), _
                        .MessageType = MessageType.Error _
                    })
                    m_Success = False
                End Try
                MyGlobals.ProfileStop(36 + xNUMC)
                xNUMC += 1
            Loop Until xD020SAccess Is Nothing

            '-------------------------------------------------------------------------------
            '  Endeverarbeitung
            '-------------------------------------------------------------------------------
            If m_Success Then
                m_Parent.CommitTrans()
            Else
                m_Parent.Rollback()
            End If
        End If
        ' Whenever m_Success ends false, from this chain or any earlier step, one global ZNW error
        ' is added.
        If Not m_Success Then
            m_Result.Messages.Add(New CMessageInfo With { _
                .Row = -1, _
                .Column = -1, _
                .Message = m_Parent.R3Message("ZNW"), _
                .MessageType = MessageType.Error _
            })
        End If
    End Sub

    '****************************************************************************************************************************
    '* Execute all gaxl_transform queries.
    '***************************************************************************************************************************/
    Private Sub TransformData()
        ' Same chain pattern as CheckData, over GAXL_TRANSFORM_n. WriteData calls it inside its
        ' own transaction after the records are written. Failures only add messages and clear
        ' m_Success, so WriteData still commits.
        Dim xNUMC As Integer = 0
        Dim xD020SAccess As Microsoft.Office.Interop.Access.Dao.QueryDef

        m_Parent.BeginTrans()
        Try
            '-------------------------------------------------------------------------------
            ' Peform module entry
            '-------------------------------------------------------------------------------

            Do
                '------------------------------------------------------------------------------------
                '****  IMPORT-Parameter :  Nummer aus TODO-Tabelle                               ****
                '------------------------------------------------------------------------------------
                Try
                    xD020SAccess = MyGlobals.OpenQuery("GAXL_TRANSFORM_" & xNUMC, m_DB)
                Catch ex As Exception
                    xD020SAccess = Nothing
                End Try
                If xD020SAccess Is Nothing Then Exit Sub
                MyGlobals.ProfileStart(50 + xNUMC)
                Try
                    xD020SAccess.Execute(Microsoft.Office.Interop.Access.Dao.RecordsetOptionEnum.dbFailOnError)
                Catch ex As Exception
                    m_Result.Messages.Add(New CMessageInfo With { _
                        .Row = -1, _
                        .Column = -1, _
                        .Message = m_Parent.R3Message("ZDB", "TRANSFORM #" & xNUMC & ": " & ex.Message), _
                        .MessageType = MessageType.Error _
                    })
                    m_Success = False
                End Try
                MyGlobals.ProfileStop(50 + xNUMC)
                xNUMC += 1
            Loop Until xD020SAccess Is Nothing

            '  Endeverarbeitung
            ' --- Endeverarbeitung
        Finally
            m_Parent.CommitTrans()
        End Try
    End Sub

    '****************************************************************************************************************************
    '*  Write error messages from gaxl_errors
    '***************************************************************************************************************************/
    Private Sub CollectErrors()
        ' Each record of GAXL_ERRORS names a message in subrc and carries cell references from
        ' field 1 onward; field 0 is skipped. Every non-Null field becomes one message. A
        ' one-character subrc gets an E prefix: "5" gives message ZE5, "12" gives Z12. A missing
        ' query raises ERR_UPDATE with ZUE, which AdjustData catches before rolling back the
        ' merge.
        Dim validationQuery As Microsoft.Office.Interop.Access.Dao.QueryDef = MyGlobals.OpenQuery("GAXL_ERRORS", m_DB)
        If validationQuery Is Nothing Then
            Throw New CSAPConsAccessException With {.ErrorCode = ERR_UPDATE, .MessageID = "ZUE"}
        End If

        Dim xRecordSet As Microsoft.Office.Interop.Access.Dao.Recordset
        xRecordSet = validationQuery.OpenRecordset
        ' Any exception while reading adds one global ZIE error and stops reading the remaining
        ' records. The recordset is closed in the Finally either way.
        Try
            '------------------------------------------------------------------------------------
            '*  IMPORT-Parameter : FELDNAME (CHAR 10)
            '------------------------------------------------------------------------------------

            Do Until xRecordSet.EOF

                Dim xErrorS As String

                For iFieldLoop As Integer = 1 To xRecordSet.Fields.Count - 1
                    '* ZEIGER = 0 .. Spalten-/Bezeichnungsfeld ; ZEIGER <> 0 Datenfeld
                    If Not MyGlobals.IsDBNull(xRecordSet.Fields(iFieldLoop)) Then
                        xErrorS = MyGlobals.GetString(xRecordSet.Fields("subrc"))
                        If xErrorS.Length = 1 Then
                            xErrorS = "E" + xErrorS
                        End If
                        MessageAppend(xRecordSet.Fields(iFieldLoop).Value, "Z" & xErrorS)
                    End If
                Next iFieldLoop
                xRecordSet.MoveNext()
            Loop
        Catch ex As Exception
            If GAXL.m_Logger.IsErrorEnabled Then
                GAXL.m_Logger.Error("Exception in method CollectErrors: ", ex)
            End If
            m_Result.Messages.Add(New CMessageInfo With { _
                .Row = -1, _
                .Column = -1, _
                .Message = m_Parent.R3Message("ZIE"), _
                .MessageType = MessageType.Error _
            })
        Finally
            xRecordSet.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the content of GAXL_FILC_DB with one record per cell whose column and row are both
    ''' Ok, then runs TransformData in the same transaction. A cell whose column or row failed gets
    ''' one error per failure instead. Cells flagged Ignore get neither a record nor a message. The
    ''' commit comes only after the transform chain.
    ''' </summary>
    Private Sub WriteData( _
            ByVal aFixed As IEnumerable(Of CharVal), _
            ByVal aXDim As CharValDimension, _
            ByVal aYDim As CharValDimension, _
            ByVal aData As IEnumerable(Of CDataInstance))
        If aFixed Is Nothing Then Throw New ArgumentNullException("aFixed", "Parameter aFixed is nothing.")
        If aXDim Is Nothing Then Throw New ArgumentNullException("aXDim", "Parameter aXDim is nothing.")
        If aYDim Is Nothing Then Throw New ArgumentNullException("aYDim", "Parameter aYDim is nothing.")
        If aData Is Nothing Then Throw New ArgumentNullException("aData", "Parameter aData is nothing.")

        Dim xFilcRs As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim xKeyFigName As String = String.Empty

        m_Parent.BeginTrans()
        Try
            ' Emptied first, so the table holds only this call's cells.
            m_DB.Execute("delete * from gaxl_filc_db")

            '-----------------------------------------------------------------------------------------------------------------------
            ' open recordset
            '-----------------------------------------------------------------------------------------------------------------------
            xFilcRs = m_DB.OpenRecordset("GAXL_FILC_DB")

            '-----------------------------------------------------------------------------------------------------------------------
            ' read measures and write as new record
            '-----------------------------------------------------------------------------------------------------------------------
            Dim x As Integer
            Dim y As Integer
            For Each xData As CDataInstance In aData
                ' Column indexes the X dimension and Row indexes the Y dimension, in the messages
                ' too.
                x = xData.Column
                y = xData.Row

                ' Both tests read only char 0, which Load filled with the failing flag and value
                ' of its column or row. The message id is "ZC" plus the numeric value of the flag.
                If aXDim(0)(x).FlagChar <> MyGlobals.FlagCharType.Ok AndAlso aXDim(0)(x).FlagChar <> MyGlobals.FlagCharType.Ignore Then
                    m_Result.Messages.Add(New CMessageInfo With { _
                        .Row = y, _
                        .Column = x, _
                        .Message = m_Parent.R3Message("ZC" & aXDim(0)(x).FlagChar, aXDim(0)(x).ValueId), _
                        .MessageType = MessageType.Error _
                    })
                End If

                If aYDim(0)(y).FlagChar <> MyGlobals.FlagCharType.Ok AndAlso aYDim(0)(y).FlagChar <> MyGlobals.FlagCharType.Ignore Then
                    m_Result.Messages.Add(New CMessageInfo With { _
                        .Row = y, _
                        .Column = x, _
                        .Message = m_Parent.R3Message("ZC" & aYDim(0)(y).FlagChar, aYDim(0)(y).ValueId), _
                        .MessageType = MessageType.Error _
                    })
                End If

                If aXDim(0)(x).FlagChar = MyGlobals.FlagCharType.Ok AndAlso aYDim(0)(y).FlagChar = MyGlobals.FlagCharType.Ok Then
                    xFilcRs.AddNew()

                    ' Fixed values go into fields named by their translated CharId. A KEYFIG entry
                    ' instead chooses the field that receives the cell value, by translating its
                    ' ValueId. The X and Y loops below can set the key figure or further fields
                    ' for this cell.
                    For Each xCharVal As CharVal In aFixed
                        If Not String.IsNullOrEmpty(xCharVal.CharId) Then
                            If String.Compare(xCharVal.CharId, "KEYFIG", StringComparison.InvariantCulture) = 0 Then
                                xKeyFigName = m_Parent.FieldTranslate(xCharVal.ValueId, True)
                            Else
                                MyGlobals.SetString(xFilcRs.Fields(xCharVal.CharId), xCharVal.ValueId)
                            End If
                        End If
                    Next

                    ' Every X char of the cell's column sets its field when its own flag is Ok.
                    ' Field names come from element 0, the only one Load translated.
                    For iDim As Integer = 0 To aXDim.Count - 1
                        If Not String.IsNullOrEmpty(aXDim(iDim)(0).CharId) AndAlso aXDim(iDim)(x).FlagChar = MyGlobals.FlagCharType.Ok Then
                            If String.Compare(aXDim(iDim)(0).CharId, "KEYFIG", StringComparison.InvariantCulture) = 0 Then
                                xKeyFigName = m_Parent.FieldTranslate(aXDim(iDim)(x).ValueId, True)
                            Else
                                MyGlobals.SetString(xFilcRs.Fields(aXDim(iDim)(0).CharId), aXDim(iDim)(x).ValueId)
                            End If
                        End If
                    Next

                    For iDim As Integer = 0 To aYDim.Count - 1
                        If Not String.IsNullOrEmpty(aYDim(iDim)(0).CharId) AndAlso aYDim(iDim)(y).FlagChar = MyGlobals.FlagCharType.Ok Then
                            If String.Compare(aYDim(iDim)(0).CharId, "KEYFIG", StringComparison.InvariantCulture) = 0 Then
                                xKeyFigName = m_Parent.FieldTranslate(aYDim(iDim)(y).ValueId, True)
                            Else
                                MyGlobals.SetString(xFilcRs.Fields(aYDim(iDim)(0).CharId), aYDim(iDim)(y).ValueId)
                            End If
                        End If
                    Next

                    ' Value is an integer scaled by 10^DecimalPlaces. Example: Value 12345 with 2
                    ' places is stored as 123.45. With 5 places, Case Else divides five times by
                    ' 10 and gives 0.12345. A negative place count leaves the value unscaled
                    ' because the loop does not run.
                    Select Case xData.DecimalPlaces
                        Case 0
                            MyGlobals.SetDouble(xFilcRs.Fields(xKeyFigName), xData.Value)
                        Case 1
                            MyGlobals.SetDouble(xFilcRs.Fields(xKeyFigName), xData.Value / 10)
                        Case 2
                            MyGlobals.SetDouble(xFilcRs.Fields(xKeyFigName), xData.Value / 100)
                        Case 3
                            MyGlobals.SetDouble(xFilcRs.Fields(xKeyFigName), xData.Value / 1000)
                        Case Else
                            MyGlobals.SetDouble(xFilcRs.Fields(xKeyFigName), xData.Value)
                            For ii As Integer = 1 To xData.DecimalPlaces
                                MyGlobals.SetDouble(xFilcRs.Fields(xKeyFigName), MyGlobals.GetDouble(xFilcRs.Fields(xKeyFigName)) / 10)
                            Next
                    End Select

                    ' Ref<keyfig> stores "column row", for example "3 7". MessageAppend parses
                    ' exactly this form back into a column and a row.
                    MyGlobals.SetString(xFilcRs.Fields("Ref" & xKeyFigName), (xData.Column & " " & xData.Row))

                    xFilcRs.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)
                End If
            Next

            '------------------------------------------------------------------------------------------------------------------------
            ' data transformation (note that an error must not rearange the data)
            '------------------------------------------------------------------------------------------------------------------------

            If GAXL.m_Logger.IsDebugEnabled Then
                ' In debug mode, a copy of the records as they were before TransformData is kept
                ' in [GAXL_FILC_DB_$].
                m_DB.Execute("Delete * from [GAXL_FILC_DB_$]")
                m_DB.Execute("INSERT INTO [gaxl_filc_db_$] SELECT GAXL_FILC_DB.* FROM GAXL_FILC_DB")
            End If
            TransformData()

            If GAXL.m_Logger.IsDebugEnabled Then
                MyGlobals.TraceRS(m_DB.OpenRecordset("GAXL_UPDATE"), GAXL.m_Logger)
            End If
            m_Parent.CommitTrans()
        Catch
            ' Any exception undoes the records written above and is passed on to Load.
            m_Parent.Rollback()
            Throw
        Finally
            If xFilcRs IsNot Nothing Then
                xFilcRs.Close()
            End If
        End Try
    End Sub

    Private Sub AdjustData( _
            ByVal aFixed As IEnumerable(Of CharVal), _
            ByVal aKeyFigs As IEnumerable(Of String), _
            ByVal aSignHandling As SignHandlingType)

        If aFixed Is Nothing Then Throw New ArgumentNullException("aFixed", "Parameter aFixed is nothing.")
        If aKeyFigs Is Nothing Then Throw New ArgumentNullException("aKeyFigs", "Parameter aKeyFigs is nothing.")

        '------------------------------------------------------------------------------------------------------------------------
        ' sign adjustments
        '------------------------------------------------------------------------------------------------------------------------
        Dim xSignCharacter As String
        ' Sign handling chooses the query pair GAXL_ADJUST_SIGN_<c>_0 and _1. Plus gives +, Minus
        ' gives -, and Reverse or any other value gives 0. Example: Minus runs
        ' GAXL_ADJUST_SIGN_-_0, then GAXL_ADJUST_SIGN_-_1.
        Select Case aSignHandling
            Case SignHandlingType.Reverse
                xSignCharacter = "0"
            Case SignHandlingType.Plus
                xSignCharacter = "+"
            Case SignHandlingType.Minus
                xSignCharacter = "-"
            Case Else
                xSignCharacter = "0"
        End Select

        '-------------------------------------------------------------------------------------------------------------------
        'INPUTY-Parameter
        '-------------------------------------------------------------------------------------------------------------------
        ' Table DYNPROS initialisieren
        '
        ' und mit den abweichenden Standardwerten fuellen
        '
        '-------------------------------------------------------------------------------------------------------------------
        MyGlobals.ProfileStart(1)
        ' Order of the steps: slice get, generate, check, sign adjustment, then the merge chain
        ' with error collection. The first three each open and commit their own transaction.
        PrepareDataSlice()
        MyGlobals.ProfileStop(1)
        '------------------------------------------------------------------------------------------------------------------------
        ' procedures for which currently a drive is active
        '------------------------------------------------------------------------------------------------------------------------
        MyGlobals.ProfileStart(MyGlobals.Profile.GenerateData)
        GenerateData()
        MyGlobals.ProfileStop(MyGlobals.Profile.GenerateData)
        '------------------------------------------------------------------------------------------------------------------------
        ' check data (reset entry fields of gaxl_filc_db, if necessary)
        '------------------------------------------------------------------------------------------------------------------------
        CheckData()
        '------------------------------------------------------------------------------------------------------------------------
        ' sign adjustments
        '------------------------------------------------------------------------------------------------------------------------
        MyGlobals.ProfileStart(8)
        ' The sign queries run without a transaction of their own and without dbFailOnError. If
        ' OpenQuery returns Nothing here, the call on it throws and the exception reaches Load's
        ' outer handler.
        MyGlobals.OpenQuery("GAXL_ADJUST_SIGN_" & xSignCharacter & "_0", m_DB).Execute()
        MyGlobals.OpenQuery("GAXL_ADJUST_SIGN_" & xSignCharacter & "_1", m_DB).Execute()
        If GAXL.m_Logger.IsDebugEnabled Then
            MyGlobals.TraceRS(m_DB.OpenRecordset("GAXL_UPDATE"), GAXL.m_Logger)
        End If
        MyGlobals.ProfileStop(8)

        '------------------------------------------------------------------------------------------------------------------------
        ' merge data and GAXL_UPDATE (incl. change documents for measures) 
        '------------------------------------------------------------------------------------------------------------------------
        MyGlobals.ProfileStart(5)

        ' Merge chain GAXL_INSERT_MERGE_n, run in one transaction together with CollectErrors.
        m_Parent.BeginTrans()
        Dim xNUMC As Integer = 0
        Dim xD020SAccess As Microsoft.Office.Interop.Access.Dao.QueryDef

        Try
            '-------------------------------------------------------------------------------
            ' Peform module entry
            '-------------------------------------------------------------------------------
            Do
                '------------------------------------------------------------------------------------
                '****  IMPORT-Parameter :  Nummer aus TODO-Tabelle                               ****
                '------------------------------------------------------------------------------------
                MyGlobals.ProfileStart(20 + xNUMC)
                Try
                    xD020SAccess = MyGlobals.OpenQuery("GAXL_INSERT_MERGE_" & xNUMC, m_DB)
                Catch ex As Exception
                    xD020SAccess = Nothing
                End Try
                If xD020SAccess Is Nothing Then Exit Do
                ' Same parameter scheme as the copy query in UpdateData: all parameters start
                ' False, and the P parameter of each key figure of this call is set True. A
                ' failing query adds an error and clears m_Success, and the chain continues.
                If xD020SAccess.Parameters.Count Then
                    For Each xImp As Microsoft.Office.Interop.Access.Dao.Parameter In xD020SAccess.Parameters
                        xImp.Value = False
                    Next
                    For Each xKF As String In aKeyFigs
                        xD020SAccess.Parameters("P" & xKF).Value = True
                    Next
                End If
                Try
                    xD020SAccess.Execute(Microsoft.Office.Interop.Access.Dao.RecordsetOptionEnum.dbFailOnError)
                Catch ex As Exception
                    m_Result.Messages.Add(New CMessageInfo With { _
                        .Row = -1, _
                        .Column = -1, _
                        .Message = m_Parent.R3Message("ZDB", "INSERT & MERGE #" & xNUMC & ": " & ex.Message), _
                        .MessageType = MessageType.Error _
                    })
                    m_Success = False
                End Try
                MyGlobals.ProfileStop(20 + xNUMC)
                xNUMC += 1
            Loop Until xD020SAccess Is Nothing

            '-------------------------------------------------------------------------------
            '  Huellen entfernen
            '-------------------------------------------------------------------------------
            MyGlobals.ProfileStart(6)
            ' Error collection runs inside the merge transaction, so a missing GAXL_ERRORS query
            ' (ERR_UPDATE) also undoes the merge.
            CollectErrors()
            MyGlobals.ProfileStop(6)
            If GAXL.m_Logger.IsDebugEnabled Then
                MyGlobals.TraceRS(m_DB.OpenRecordset("GAXL_UPDATE"), GAXL.m_Logger)
            End If
            ' Committed only after CollectErrors has run.
            m_Parent.CommitTrans()
            MyGlobals.ProfileStop(5)
        Catch ex As CSAPConsAccessException
            ' Only a CSAPConsAccessException is caught here, such as the ERR_UPDATE from
            ' CollectErrors. It becomes a global message through ProcessError, and the merge
            ' transaction is rolled back.
            m_Result.Messages.Add(New CMessageInfo With { _
                .Row = -1, _
                .Column = -1, _
                .Message = m_Parent.ProcessError(ex), _
                .MessageType = MessageType.Error _
            })
            '--- Endeverarbeitung
            m_Parent.Rollback()
        End Try
    End Sub

    ''' <summary>
    ''' Adds one error whose cell is parsed from aX_Y in the form "column row". There must be
    ''' exactly two parts split on single spaces, each an integer with optional blanks and sign. "3
    ''' 7" gives column 3, row 7. "3  7" with two spaces splits into three parts and becomes a
    ''' global message at -1, -1. With aParam empty or missing, the message id is resolved without a
    ''' parameter.
    ''' </summary>
    Private Sub MessageAppend(ByVal aX_Y As String, ByVal aID As String, Optional ByVal aParam As String = "")
        Dim xMsgText As String
        Dim xCol As Integer
        Dim xRow As Integer

        If String.IsNullOrEmpty(aParam) Then
            xMsgText = m_Parent.R3Message(aID)
        Else
            xMsgText = m_Parent.R3Message(aID, aParam)
        End If

        Try
            Dim xSplit() As String = aX_Y.Split(" "c)
            If xSplit.Length <> 2 Then
                ' Thrown only to reach the shared fallback in the Catch.
                Throw New ApplicationException
            End If
            ' Nothing in aX_Y also ends at -1, -1, because Split throws inside the Try.
            xCol = Integer.Parse(xSplit(0), Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowTrailingSign)
            xRow = Integer.Parse(xSplit(1), Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowTrailingSign)
        Catch ex As Exception
            If GAXL.m_Logger.IsWarnEnabled Then
                GAXL.m_Logger.Warn("Method MessageAppend: Cannot retrieve X and Y from message -> using -1 (i.e. global message).")
            End If
            xCol = -1
            xRow = -1
        End Try

        m_Result.Messages.Add(New CMessageInfo With { _
            .Row = xRow, _
            .Column = xCol, _
            .Message = xMsgText, _
            .MessageType = MessageType.Error _
        })
    End Sub

    ''' <summary>
    ''' Classifies one value of one char. Pattern: the value is a pattern. UnknownChar: the aspect
    ''' has no definition. Authorization: the write-authorization query exists and returns no row or
    ''' a false first field. Set: the value is found as set_id in the expand snapshot. Ok: none of
    ''' these applies. Load treats every result except Ok as a failure of that column, row or fixed
    ''' value.
    ''' </summary>
    Private Function Check(ByVal aCharId As String, ByVal aCharVal As String) As MyGlobals.FlagCharType
        Dim xRS As Microsoft.Office.Interop.Access.Dao.Recordset

        If MyGlobals.IsPattern(aCharVal) Then
            Return MyGlobals.FlagCharType.Pattern
        End If

        Dim xCharDefinition As CAspectDefinition.CCharDefinitionAccess = m_Parent.CAspectDefinition.GetAspectDefinition(aCharId, True)

        If xCharDefinition Is Nothing Then
            Return MyGlobals.FlagCharType.UnknownChar
        End If

        '------------------------------------------------------------------------------------------------------------------------
        ' check authorization for char_id - char_val
        '------------------------------------------------------------------------------------------------------------------------
        MyGlobals.ProfileStart(47)
        ' The authorization query is cached per char id, so consecutive checks for the same char
        ' reuse it. If the query could not be opened, m_Query stays Nothing and no authorization
        ' test is made for that char.
        If String.Compare(m_CharIdAuth, aCharId, StringComparison.InvariantCulture) <> 0 Then
            Try
                m_Query = MyGlobals.OpenQuery("GAXL_AUTH_VAL_WRITE_" & aCharId, m_DB)
            Catch ex As Exception
                m_Query = Nothing
            End Try
            m_CharIdAuth = aCharId
        End If


        If m_Query Is Nothing = False Then
            ' Standard parameters are added on every call, then the value goes into [P<charid>].
            ' Example: char REGION with value "R1" sets parameter [PREGION] to "R1".
            m_Parent.AddStdParameter(m_Query)
            m_Query.Parameters("[P" & aCharId & "]").Value = aCharVal
            xRS = m_Query.OpenRecordset

            If xRS.EOF Then
                xRS.Close()
                Return MyGlobals.FlagCharType.Authorization
            ElseIf Not Convert.ToBoolean(xRS.Fields(0).Value) Then
                xRS.Close()
                Return MyGlobals.FlagCharType.Authorization
            Else
                xRS.Close()
            End If
        End If
        MyGlobals.ProfileStop(47)

        '------------------------------------------------------------------------------------------------------------------------
        ' check member of set 
        '------------------------------------------------------------------------------------------------------------------------
        If xCharDefinition.IsBreakdown AndAlso aCharVal = "NNNN" Then
            ' For a breakdown char, "NNNN" passes after the authorization test and is never looked
            ' up in the expand snapshot.
            Return MyGlobals.FlagCharType.Ok
        End If

        MyGlobals.ProfileStart(48)
        ' The expand snapshot is replaced only when the char id changes, and the old one is closed
        ' first. If GAXL_EXPAND_<charid> is missing or fails, m_RSSet stays Nothing and every
        ' value of that char passes this test.
        If String.Compare(m_CharIdSet, aCharId, StringComparison.InvariantCulture) <> 0 Then
            If m_RSSet IsNot Nothing Then m_RSSet.Close()
            Try
                Dim xQuery As Microsoft.Office.Interop.Access.Dao.QueryDef = MyGlobals.OpenQuery("GAXL_EXPAND_" & aCharId, m_DB)
                If xQuery Is Nothing Then
                    m_RSSet = Nothing
                Else
                    m_RSSet = xQuery.OpenRecordset(Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenSnapshot)
                End If
            Catch ex As Exception
                m_RSSet = Nothing
            End Try
            m_CharIdSet = aCharId
        End If

        Dim xFlag As MyGlobals.FlagCharType = MyGlobals.FlagCharType.Ok
        If m_RSSet IsNot Nothing Then
            ' Quotes in the value are doubled for the FindFirst criterion. A match returns Set.
            m_RSSet.FindFirst("set_id = """ & Replace(aCharVal, """", """""") & """")
            If Not m_RSSet.NoMatch Then
                xFlag = MyGlobals.FlagCharType.Set
            End If
        End If
        MyGlobals.ProfileStop(48)

        Return xFlag
    End Function

    Public ReadOnly Property Result() As CSetDataResult
        Get
            ' SuccessFlag is set from m_Success on each read. Before any Load the result reports
            ' Failure, because m_Success starts False.
            m_Result.SuccessFlag = If(m_Success, SetDataResultType.Success, SetDataResultType.Failure)
            Return CType(m_Result.Clone, CSetDataResult)
        End Get
    End Property
End Class
