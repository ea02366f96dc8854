' Reads key-figure values from a DAO database into a grid of cells addressed by X line and Y line,
' for a caller's set of axis and fixed vectors. Load drives the pipeline: ProcessVector and
' ProcessAliases turn the vectors into fixed values and two CharValDimension axes, and
' ExpandFixedSets with GetPattern, GetImplicitSet, GetSet and BindDependents expands patterns and
' sets from per-characteristic queries. SeperateQueries then recurses over every combination of
' layers, running one select each and passing every record through StoreRecord and StoreValue into
' m_Data. CompactData drops unassigned slots and applies sign inversion, and RollupHierarchy adds
' child sums to hierarchy node lines. The database, the sign-table recordset and a cached
' per-characteristic recordset survive between Load calls, while m_Data and m_Exception are
' rebuilt on each call; errors raised after the argument checks end up in m_Exception, which
' Result returns together with the cells.
Option Explicit On
Option Strict On

Imports SAPConsBase
Imports Microsoft.Office.Interop

''' <summary>
''' Instances are meant to be reused: recordsets bound to one Database object survive while the same
''' object is passed again, and Load resets the per-call fields. Callers run Load and then read
''' Result; reading Result before any Load gives no cells and an exception message of Nothing.
''' </summary>
Friend Class CGetData
    ''' <summary>
    ''' Supplies validation, field-name translation, aliases, units, decimals, select statements and
    ''' error messages to the methods below.
    ''' </summary>
    Private m_Parent As GAXL
    ''' <summary>
    ''' Database of the previous Load, compared with Object.Equals so that passing another Database
    ''' object reopens the sign recordset and drops the cached recordsets.
    ''' </summary>
    Private m_DB As Access.Dao.Database
    ''' <summary>
    ''' Flat grid with one slot per X line and Y line at index x * m_YSize + y. ProcessVector fills
    ''' it with Nothing placeholders, StoreValue creates cells on demand, and CompactData removes
    ''' unused slots, after which positions are known only from Row and Col.
    ''' </summary>
    Private m_Data As List(Of DataCell)
    ''' <summary>
    ''' Copied from Load; only Result reads it, to blank out units when the caller did not ask for
    ''' them.
    ''' </summary>
    Private m_ReturnUnits As Boolean
    ''' <summary>
    ''' Number of Y lines, set by ProcessVector. With 3 Y lines, the cell x = 2, y = 1 lives at
    ''' index 2 * 3 + 1 = 7.
    ''' </summary>
    Private m_YSize As Integer
    ''' <summary>
    ''' Empty after a successful Load; otherwise the message from m_Parent.ProcessError for coded
    ''' errors, or the plain exception message. Result hands it out unchanged.
    ''' </summary>
    Private m_Exception As String
    ''' <summary>
    ''' m_LastId and m_LastRS cache the most recently opened per-characteristic recordset between
    ''' calls; it is reused while the key repeats, the CharId in GetImplicitSet and the query name in
    ''' GetPattern.
    ''' </summary>
    Private m_LastId As String = String.Empty
    Private m_LastRS As Access.Dao.Recordset = Nothing
    ''' <summary>
    ''' QueryDef last opened by GetImplicitSet for a GAXL_EXPAND_ query; its parameters are bound
    ''' before m_LastRS is opened from it. Set to Nothing when the database changes.
    ''' </summary>
    Private m_Query As Access.Dao.QueryDef = Nothing
    ''' <summary>
    ''' Dynaset over the GAXL_SIGN query, opened once per database. StoreValue calls FindFirst on
    ''' it, which DAO supports on dynasets, to look up a sign inversion that overrides the record's
    ''' own $INVERT flag.
    ''' </summary>
    Private m_RSSign As Access.Dao.Recordset = Nothing
    ''' <summary>
    ''' Scratch buffer shared by the debug output in Load and the sign criteria in StoreValue. Each
    ''' user clears it first, so the two uses must not overlap.
    ''' </summary>
    Private m_StringBuilder As New System.Text.StringBuilder()

    ''' <summary>
    ''' Sign status of one cell. Unknown until its first record; Consistent while every non-dominant
    ''' record so far had the same invert flag; Inconsistent once they disagree, which makes
    ''' CompactData fail the load; Dominant once a dominant record or a sign-table hit fixed the
    ''' inversion, after which non-dominant records no longer change it.
    ''' </summary>
    Private Enum ComputeState
        Unknown = 0
        Consistent = 1
        Inconsistent = 2
        Dominant = 3
    End Enum

    ''' <summary>
    ''' One grid cell. Row and Col start at -1 and are set only when StoreValue may assign a value,
    ''' so a cell created just to track sign state keeps Col = -1 and is removed by CompactData.
    ''' </summary>
    Private Class DataCell
        Public Sub New()
            Me.Row = -1
            Me.Col = -1
        End Sub

        Public Property Row As Integer
        Public Property Col As Integer
        Public Property Unit As String
        ''' <summary>
        ''' Decimal places of Unit. Zero also means the unit has not been computed yet, so
        ''' StoreValue recomputes Unit and Decimals on each record while this stays 0.
        ''' </summary>
        Public Property Decimals As Integer
        ''' <summary>
        ''' Sum of all assigned record values, each already multiplied by 10 ^ Decimals. Inversion
        ''' is applied once, later, in CompactData.
        ''' </summary>
        Public Property Value As Double
        Public Property IsInverted As Boolean
        Public Property SignState As ComputeState
    End Class

    ''' <summary>
    ''' Only stores the parent; no database work happens until Load.
    ''' </summary>
    Friend Sub New(ByVal aParent As GAXL)
        m_Parent = aParent
    End Sub

    ''' <summary>
    ''' Runs the whole retrieval for one request. The three argument checks sit outside the Try, so
    ''' their exceptions reach the caller; every exception after them is logged and turned into
    ''' m_Exception instead, for Result to report. The steps must keep their order: the vectors
    ''' define the axes, expansion defines set members and layers, the queries fill m_Data, and
    ''' compaction must precede the rollup because the rollup reads Row and Col.
    ''' </summary>
    Friend Sub Load(ByVal aDB As Access.Dao.Database, ByVal aAspectId As String _
         , ByVal aSignHandling As SignHandlingType _
         , ByVal aReturnUnits As Boolean _
         , ByVal aVectors As IEnumerable(Of CVector))

        '----- pre-conditions ---------------------------------------------------
        If aDB Is Nothing Then
            Throw New ArgumentNullException("aDB", "Parameter aDB is nothing")
        End If

        If String.IsNullOrEmpty(aAspectId) Then
            Throw New ArgumentException("Parameter aAspectId is empty string or nothing.", "aAspectId")
        End If

        If aVectors Is Nothing Then
            Throw New ArgumentNullException("aVectors", "Parameter aVectors is nothing")
        End If

        '----- initialisation ---------------------------------------------------
        Me.m_ReturnUnits = aReturnUnits

        ' Working structures for one call: lCharValList gathers the variable CharVals per
        ' characteristic, lFixed gets one slot per fixed characteristic, and each dimension holds
        ' one column per axis characteristic with one entry per line.
        Dim lCharValList As New CharValList(Me.m_Parent)
        Dim lFixed As New List(Of CharVal)
        Dim lXDim As New CharValDimension()
        Dim lYDim As New CharValDimension()

        '----- database buisness ------------------------------------------------
        Try
            ' if different database than previous time, reinitialise
            If Me.m_DB Is Nothing OrElse Not Object.Equals(Me.m_DB, aDB) Then
                ' Recordsets belong to the database they were opened on, so a different Database
                ' object reopens the sign recordset and forgets the cached m_LastId, m_LastRS and
                ' m_Query.
                Me.m_DB = aDB

                Me.m_RSSign = MyGlobals.OpenQuery("GAXL_SIGN", Me.m_DB).OpenRecordset(Access.Dao.RecordsetTypeEnum.dbOpenDynaset)

                Me.m_LastId = String.Empty
                Me.m_LastRS = Nothing
                Me.m_Query = Nothing
            End If

            ' Cleared on every call so a message or cells from an earlier call never survive.
            Me.m_Exception = String.Empty
            ' If ProcessVector fails before allocating the grid, Result sees Nothing and returns
            ' no cells.
            Me.m_Data = Nothing

            ' check pre-condtion in database-context again
            Me.m_Parent.IsValidAspect(aAspectId)

            '***********************************************************************************************************************
            '    unify types of vectors
            MyGlobals.ProfileStart(1)
            ' ProcessVector must run first: it creates the CharVals in lCharValList and lFixed
            ' that ProcessAliases then checks for aliases, and it allocates m_Data.
            Me.ProcessVector(aVectors, lCharValList, lFixed, lXDim, lYDim)
            Me.ProcessAliases(lCharValList, lFixed)
            lXDim.TranslateGaps()
            lYDim.TranslateGaps()
            MyGlobals.ProfileStop(1)

            ' Debug dump of the unified structures: one line per variable CharVal, per fixed
            ' CharVal and per axis column.
            If GAXL.m_Logger.IsDebugEnabled Then
                GAXL.m_Logger.Debug("variable------------------------------------------------------")
                For Each lCharVal As KeyValuePair(Of String, IList(Of CharVal)) In lCharValList
                    For Each lChar As CharVal In lCharVal.Value
                        GAXL.m_Logger.Debug(lChar.CharId + ", " + lChar.ValueId + ", " + lChar.IsAliasExpansion.ToString() + ", " + lChar.IsSet.ToString() + ", " + lChar.IsNode.ToString() + ", " + lChar.HierarchyId + ", " + lChar.ParentCharId)
                    Next
                Next
                GAXL.m_Logger.Debug("fixed---------------------------------------")
                For Each lChar As CharVal In lFixed
                    GAXL.m_Logger.Debug(lChar.CharId + ", " + lChar.ValueId)
                Next
                GAXL.m_Logger.Debug("xdimension---------------------------------------")
                For Each lVector As CharVector In lXDim
                    Me.m_StringBuilder.Clear()
                    For Each lChar As CharVal In lVector
                        Me.m_StringBuilder.Append(" ")
                        Me.m_StringBuilder.Append(lChar.ValueId)
                    Next
                    GAXL.m_Logger.Debug(Me.m_StringBuilder.ToString())
                Next
                GAXL.m_Logger.Debug("ydimension---------------------------------------")
                For Each lVector As CharVector In lYDim
                    Me.m_StringBuilder.Clear()

                    For Each lChar As CharVal In lVector
                        Me.m_StringBuilder.Append(" ")
                        Me.m_StringBuilder.Append(lChar.ValueId)
                    Next
                    GAXL.m_Logger.Debug(Me.m_StringBuilder.ToString())
                Next
            End If


            '***********************************************************************************************************************
            '    expand fixed sets
            '    remove all lines from XDimension and YDimension where one value of fixed set
            '       does not match the value of CVectors
            MyGlobals.ProfileStart(2)

            ' Expansion runs after alias handling, so alias set items already exist, and before
            ' any query, so that set members, implicit sets and stop layers are in place when
            ' SeperateQueries walks the layers.
            Me.ExpandFixedSets(lFixed, lCharValList)
            lXDim.IgnoreEmptySet()
            lYDim.IgnoreEmptySet()
            MyGlobals.ProfileStop(2)

            '***********************************************************************************************************************
            '    select data
            '       pass all lines of XDimension and YDimension
            '       build SQL-Statement
            '       perform SQL-query
            '       store values
            MyGlobals.ProfileStart(4)
            ' One slot per axis characteristic (column); the bound Count - 1 gives Count elements.
            ' SeperateQueries writes the layer currently chosen for each column into them during
            ' its recursion.
            Dim lXLayer(lXDim.Count - 1) As Integer
            Dim lYLayer(lYDim.Count - 1) As Integer

            ' Starts the recursion at the first X column, unswapped; all query execution and cell
            ' storing happens inside this call.
            Me.SeperateQueries(lXDim, lYDim, lXLayer, lYLayer, lCharValList, lFixed, 0, False, aSignHandling)
            MyGlobals.ProfileStop(4)

            '************************************************************************************************************************
            '   look for values which shall be compacted
            Me.CompactData()

            '*************************************************************************************************************************
            '    rollup hierarchy
            Me.RollupHierarchy(lXDim, True, lYDim(0).Count)
            ' The X rollup gets the number of Y lines as its sum length, this one the number of X
            ' lines. Running after the X rollup, it sums cells that already contain X node totals.
            Me.RollupHierarchy(lYDim, False, lXDim(0).Count)

            If GAXL.m_Logger.IsDebugEnabled Then
                GAXL.m_Logger.Debug("GetData found " & Me.m_Data.Count & " values")
                For Each lDatum As DataCell In Me.m_Data
                    GAXL.m_Logger.Debug(lDatum.Col & ", " & lDatum.Row & ", " & lDatum.Value & ", " & lDatum.Unit & ", " & lDatum.Decimals)
                Next
            End If

        Catch exAccess As CSAPConsAccessException

            If GAXL.m_Logger.IsErrorEnabled Then
                GAXL.m_Logger.Error("Exception in method CGetData.Load: ", exAccess)
            End If

            ' Coded errors are turned into a message by the parent rather than using the raw
            ' exception text.
            Me.m_Exception = Me.m_Parent.ProcessError(exAccess)

        Catch ex As Exception

            If GAXL.m_Logger.IsErrorEnabled Then
                GAXL.m_Logger.Error("Unexpected exception in method CGetData.Load: ", ex)
            End If

            'creates an errormessage if unexpected execption
            Me.m_Exception = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Turns the flat vector list into the fixed slots and the X and Y dimensions in two passes
    ''' over aVectors. The first pass normalizes ids in place, validates characteristics and
    ''' collects the characteristic names per axis and for the fixed part; the second places each
    ''' value at its line. Vectors of one characteristic must be consecutive on an axis, because a
    ''' change of CharId restarts the line counter. At the end a KEYFIG is required somewhere and
    ''' m_Data is allocated for X lines times Y lines.
    ''' </summary>
    Private Sub ProcessVector(ByVal aVectors As IEnumerable(Of CVector), ByVal aCharValList As CharValList _
             , ByVal aFixed As IList(Of CharVal), ByVal aXDim As CharValDimension, ByVal aYDim As CharValDimension)
        '----- pre conditions ---------------------------------------------------
        If aVectors Is Nothing Then
            Throw New ArgumentNullException("aVectors", "Parameter aVectors is nothing.")
        End If

        If aCharValList Is Nothing Then
            Throw New ArgumentNullException("aCharValList", "Parameter aCharValList is nothing.")
        End If

        If aFixed Is Nothing Then
            Throw New ArgumentNullException("aFixed", "Parameter aFixed is nothing.")
        End If

        If aXDim Is Nothing Then
            Throw New ArgumentNullException("aXDim", "Parameter aXDim is nothing.")
        End If

        If aYDim Is Nothing Then
            Throw New ArgumentNullException("aYDim", "Parameter aYDim is nothing.")
        End If

        '----- initialisation ---------------------------------------------------
        aFixed.Clear()
        aXDim.Clear()
        aYDim.Clear()

        Dim lXIdx, lYIdx As Integer
        Dim lXCurrChar, lYCurrChar As String
        Dim lKeyFigFixed As Boolean = False
        Dim lCompChar As String
        ' Dim with several names and As New creates a separate CListAsSet for each name, so the X
        ' and Y header lists are independent.
        Dim lXHeaderList, lYHeaderList As New CListAsSet
        Dim lFixedList As New CListAsSet
        Dim lChar As CharVal

        '----- get list of characteristics on the axis and fixed region -----------
        If GAXL.m_Logger.IsDebugEnabled Then
            GAXL.m_Logger.Debug("GetData Vectors ***************************************************************")
            For Each lVector As CVector In aVectors
                GAXL.m_Logger.Debug(lVector.CharId + ", " + lVector.Direction.ToString() + ", " + lVector.ValueId + ", " + _
                                   lVector.IsSet.ToString() + ", " + lVector.IsNode.ToString() + ", " + lVector.CanIgnore.ToString() + _
                                   ", " + lVector.HierId)
            Next
            GAXL.m_Logger.Debug("*******************************************************************************")
        End If

        '       ensure that for every characteristic on an axis a vector "header" exists
        MyGlobals.EnsureThatHeaderExists(aVectors, DirectionType.X_AXIS)
        MyGlobals.EnsureThatHeaderExists(aVectors, DirectionType.Y_AXIS)

        ' collect characteristics on the x and y axis
        '       collect characteristics in fixed part
        '       build key figure list
        lXCurrChar = Nothing
        lYCurrChar = Nothing
        For Each lVector As CVector In aVectors
            ' The normalized ids are written back into the caller's CVector objects, so the second
            ' pass below and the caller both see them. CharId is normalized first because
            ' NormalizeInput uses it.
            lVector.CharId = MyGlobals.NormalizeID(lVector.CharId)
            lVector.ValueId = MyGlobals.NormalizeInput(Me.m_Parent, lVector.ValueId, lVector.CharId)

            ' valid characteristic (no variable, no keyword "KEYFIG")
            Me.m_Parent.IsValidCharacteristic(lVector.CharId)

            Select Case lVector.Direction

                ' Ignorable fixed vectors get no slot at all. A compound characteristic gets its
                ' own slot right after its base characteristic; when GetCompChar finds none, the
                ' compound value is cleared and plays no further part.
                Case DirectionType.FIXED
                    If Not lVector.CanIgnore Then
                        lFixedList.Add(lVector.CharId)


                        If Not String.IsNullOrEmpty(lVector.CompoundChar) Then
                            lCompChar = Me.m_Parent.GetCompChar(lVector.CompoundChar)
                            If String.IsNullOrEmpty(lCompChar) Then
                                lVector.CompoundChar = String.Empty
                            Else
                                lVector.CompoundChar = _
                                    MyGlobals.NormalizeInput(Me.m_Parent, lVector.CompoundChar, lCompChar)
                                lFixedList.Add(lVector.CompoundChar)
                            End If
                        End If
                    End If

                Case DirectionType.X_AXIS
                    ' build list of all characteristics per axis
                    If String.Compare(lXCurrChar, lVector.CharId, StringComparison.InvariantCulture) <> 0 Then
                        lXHeaderList.Add(lVector.CharId)
                        lXIdx = 0

                        lXCurrChar = lVector.CharId
                    End If

                    If Not String.IsNullOrEmpty(lVector.CompoundChar) AndAlso Not lVector.CanIgnore Then
                        lCompChar = Me.m_Parent.GetCompChar(lVector.CompoundChar)
                        If String.IsNullOrEmpty(lCompChar) Then
                            lVector.CompoundChar = String.Empty
                        Else
                            lVector.CompoundChar = _
                                MyGlobals.NormalizeInput(Me.m_Parent, lVector.CompoundChar, lCompChar)
                            lXHeaderList.Add(lVector.CompoundChar)
                        End If
                    End If

                    ' Counts lines of the current characteristic only; the value left after the
                    ' loop belongs to the last characteristic on the axis.
                    lXIdx += 1

                Case DirectionType.Y_AXIS
                    ' build list of all characteristics per axis
                    If String.Compare(lYCurrChar, lVector.CharId, StringComparison.InvariantCulture) <> 0 Then
                        lYHeaderList.Add(lVector.CharId)
                        lYIdx = 0

                        lYCurrChar = lVector.CharId
                    End If

                    If Not String.IsNullOrEmpty(lVector.CompoundChar) AndAlso Not lVector.CanIgnore Then
                        lCompChar = Me.m_Parent.GetCompChar(lVector.CompoundChar)
                        If String.IsNullOrEmpty(lCompChar) Then
                            lVector.CompoundChar = String.Empty
                        Else

                            lVector.CompoundChar = _
                                MyGlobals.NormalizeInput(Me.m_Parent, lVector.CompoundChar, lCompChar)
                            lYHeaderList.Add(lVector.CompoundChar)
                        End If
                    End If

                    lYIdx += 1
            End Select
        Next

        ' if helper table is empty 
        If lXHeaderList.Count = 0 Then
            ' An axis without any characteristic cannot address a cell, so the request is
            ' rejected.
            Throw New CSAPConsAccessException() With {.ErrorCode = CSAPConsAccessException.ERR_CAS_INVALID_X_HEADER}
        End If

        ' if helper table is empty 
        If lYHeaderList.Count = 0 Then
            Throw New CSAPConsAccessException() With {.ErrorCode = CSAPConsAccessException.ERR_CAS_INVALID_Y_HEADER}
        End If

        ' initialize dimensions
        aXDim.SetDimensions(lXHeaderList, lXIdx)
        ' Both axes are sized by the line count of their last characteristic, so every
        ' characteristic on an axis has to bring the same number of vectors.
        aYDim.SetDimensions(lYHeaderList, lYIdx)

        ' create fixed-dimension representing fixed part
        For indX As Integer = 0 To lFixedList.Count - 1
            ' Placeholder slots in lFixedList order, so lFixedList.IndexOf gives a
            ' characteristic's slot; the second pass fills them.
            aFixed.Add(Nothing)
        Next

        ' With no fixed characteristic, one IgnoreCharVal keeps aFixed non-empty; later code skips
        ' it by reference comparison.
        If aFixed.Count = 0 Then
            aFixed.Add(CharValDimension.IgnoreCharVal)
        End If

        ' transfer vectors into dimensions
        lXIdx = 0
        lYIdx = 0

        lXCurrChar = Nothing
        lYCurrChar = Nothing
        For Each lVector As CVector In aVectors
            Select Case lVector.Direction

                Case DirectionType.FIXED
                    If Not lVector.CanIgnore Then
                        ' lFixedList holds each name once, so all vectors of one fixed
                        ' characteristic share this slot.
                        Dim lFixedIdx As Integer = lFixedList.IndexOf(lVector.CharId)

                        ' The first vector of a fixed characteristic creates its value. Later
                        ' vectors for the same characteristic are only checked against it and fail
                        ' with ERR_CAS_INVALID_CHAR_VALUE when their value differs.
                        If aFixed(lFixedIdx) Is Nothing Then
                            ' check the ValueId whether correct pattern
                            If MyGlobals.IsPattern(lVector.ValueId) Then
                                ' A pattern value is only accepted when the aspect definition of
                                ' the characteristic allows wildcards; the error names the
                                ' description and the offending value.
                                Dim lTempChar As CAspectDefinition.CCharDefinitionAccess _
                                    = Me.m_Parent.CAspectDefinition.GetAspectDefinition(lVector.CharId, False)
                                If lTempChar.AllowWildcard = False Then
                                    Throw New CSAPConsAccessException() With {.ErrorCode = CSAPConsAccessException.ERR_CAS_INVALID_CHAR_VALUE, _
                                                                              .Parameter = lTempChar.Description + " ~ " + lVector.ValueId}
                                End If
                            End If

                            ' Non-KEYFIG fixed values get their database column name from
                            ' FieldTranslate. KEYFIG is created through aCharValList.CreateCharVal
                            ' instead and marks that a key figure exists.
                            If String.Compare(lVector.CharId, "KEYFIG", StringComparison.InvariantCulture) <> 0 Then
                                lChar = New CharVal(lVector.CharId)
                                lChar.CharIdAccess = Me.m_Parent.FieldTranslate(lVector.CharId, False)
                                lChar.ValueId = lVector.ValueId
                                lChar.IsSet = If(lVector.IsSet, MyGlobals.SetType.Dynamic, MyGlobals.SetType.None)
                                lChar.IsNode = lVector.IsNode
                                lChar.HierarchyId = lVector.HierId
                                aFixed(lFixedIdx) = lChar
                            Else
                                lKeyFigFixed = True

                                ' in case "KEYFIG"
                                aFixed(lFixedIdx) _
                                    = aCharValList.CreateCharVal("KEYFIG" _
                                                            , lVector.ValueId, If(lVector.IsSet, MyGlobals.SetType.Dynamic, MyGlobals.SetType.None) _
                                                            , lVector.IsNode, lVector.HierId, String.Empty, False)
                            End If
                        Else
                            ' fixed list of value
                            lChar = aFixed(lFixedIdx)

                            ' A later vector may narrow with a pattern: the stored value must
                            ' match it under the VB Like operator, e.g. a stored A12 passes A* and
                            ' fails B*. Plain values must be equal under invariant-culture
                            ' comparison.
                            If MyGlobals.IsPattern(lVector.ValueId) Then
                                If Not lChar.ValueId Like lVector.ValueId Then
                                    Throw New CSAPConsAccessException() With {.ErrorCode = CSAPConsAccessException.ERR_CAS_INVALID_CHAR_VALUE}
                                End If
                            ElseIf String.Compare(lVector.ValueId, lChar.ValueId, StringComparison.InvariantCulture) <> 0 Then
                                Throw New CSAPConsAccessException() With {.ErrorCode = CSAPConsAccessException.ERR_CAS_INVALID_CHAR_VALUE}
                            End If
                        End If

                        If Not String.IsNullOrEmpty(lVector.CompoundChar) Then
                            lCompChar = Me.m_Parent.GetCompChar(lVector.CharId)

                            lFixedIdx = lFixedList.IndexOf(lVector.CharId)

                            If aFixed(lFixedIdx) Is Nothing Then
                                lChar = New CharVal(lCompChar)
                                lChar.CharIdAccess = Me.m_Parent.FieldTranslate(lCompChar, False)
                                lChar.ValueId = lVector.CompoundChar
                                aFixed(lFixedIdx) = lChar
                            Else
                                lChar = aFixed(lFixedIdx)

                                ' Here the stored value is the pattern side: a concrete compound
                                ' value that matches it replaces the pattern, while a mismatch or
                                ' a differing plain value fails the request.
                                If MyGlobals.IsPattern(lChar.ValueId) Then
                                    If Not lVector.CompoundChar Like lChar.ValueId Then
                                        Throw New CSAPConsAccessException() With {.ErrorCode = CSAPConsAccessException.ERR_CAS_INVALID_CHAR_VALUE}
                                    Else
                                        lChar.ValueId = lVector.CompoundChar
                                    End If
                                ElseIf String.Compare(lVector.CompoundChar, lChar.ValueId, StringComparison.InvariantCulture) <> 0 Then
                                    Throw New CSAPConsAccessException() With {.ErrorCode = CSAPConsAccessException.ERR_CAS_INVALID_CHAR_VALUE}
                                End If
                            End If
                        End If
                    End If

                ' The line counter restarts for each new characteristic, so lXIdx is the line
                ' index within the current column, as in the first pass.
                Case DirectionType.X_AXIS
                    If String.Compare(lXCurrChar, lVector.CharId, StringComparison.InvariantCulture) <> 0 Then
                        lXCurrChar = lVector.CharId

                        lXIdx = 0

                        If String.Compare(lXCurrChar, "KEYFIG", StringComparison.InvariantCulture) = 0 Then
                            lKeyFigFixed = True
                        End If
                    End If

                    If Not lVector.CanIgnore Then
                        ' GetCharVal returns what is already at this line, e.g. when a
                        ' characteristic reappears later in the vectors. An empty ValueId only
                        ' fills a free slot with the empty marker, and a free slot otherwise gets
                        ' a new CharVal.
                        lChar = aXDim.GetCharVal(lVector.CharId, lXIdx)

                        If String.IsNullOrEmpty(lVector.ValueId) Then
                            If lChar Is Nothing Then
                                aXDim.SetEmptyCharVal(lVector.CharId, lXIdx)
                            End If
                        ElseIf lChar Is Nothing Then
                            lChar = aCharValList.CreateCharVal(lVector.CharId, lVector.ValueId, If(lVector.IsSet, MyGlobals.SetType.Dynamic, MyGlobals.SetType.None), lVector.IsNode, lVector.HierId, lVector.ParentCharId, False)
                            aXDim.SetCharVal(lChar, lXIdx)
                        ElseIf lChar IsNot CharValDimension.IgnoreCharVal Then
                            ' The pattern test is the reverse of the fixed part: the stored value
                            ' must match this vector's pattern, and a mismatch ignores the whole
                            ' line instead of failing the request.
                            If MyGlobals.IsPattern(lVector.ValueId) Then
                                If Not lChar.ValueId Like lVector.ValueId Then
                                    aXDim.SetIgnoreLine(lXIdx)
                                End If
                            ElseIf String.Compare(lChar.ValueId, lVector.ValueId, StringComparison.InvariantCulture) <> 0 Then
                                aXDim.SetIgnoreLine(lXIdx)
                            End If
                        End If

                        ' Compound values go into the compound characteristic's column. A mismatch
                        ' here empties the line with SetEmptyLine instead of ignoring it; a
                        ' concrete value matching a stored pattern replaces it.
                        If Not String.IsNullOrEmpty(lVector.CompoundChar) Then
                            lCompChar = Me.m_Parent.GetCompChar(lVector.CharId)
                            lChar = aXDim.GetCharVal(lCompChar, lXIdx)

                            If lChar Is Nothing Then
                                ' if CharValDimension.EmptyCharVal this functions returns nothing
                                lChar = aCharValList.CreateCharVal(lCompChar, lVector.CharId, MyGlobals.SetType.None, False, _
                                                                   String.Empty, String.Empty, False)
                                aXDim.SetCharVal(lChar, lXIdx)
                            ElseIf lChar IsNot CharValDimension.EmptyCharVal Then
                                If MyGlobals.IsPattern(lChar.ValueId) Then
                                    If Not lVector.CompoundChar Like lChar.ValueId Then
                                        aXDim.SetEmptyLine(lXIdx)
                                    Else
                                        lChar = aCharValList.CreateCharVal(lCompChar, lVector.CharId, MyGlobals.SetType.None, False, _
                                                                           String.Empty, String.Empty, False)
                                        aXDim.SetCharVal(lChar, lXIdx)
                                    End If
                                ElseIf String.Compare(lVector.CompoundChar, lChar.ValueId, StringComparison.InvariantCulture) <> 0 Then
                                    aXDim.SetEmptyLine(lXIdx)
                                End If

                            End If
                        End If
                    Else
                        ' Ignorable vectors still occupy their line position, holding
                        ' IgnoreCharVal.
                        aXDim.SetIgnoreCharVal(lVector.CharId, lXIdx)
                    End If

                    lXIdx += 1

                ' Mirror of the X branch for the Y axis, using aYDim and lYIdx.
                Case DirectionType.Y_AXIS
                    If String.Compare(lYCurrChar, lVector.CharId, StringComparison.InvariantCulture) <> 0 Then
                        lYCurrChar = lVector.CharId

                        lYIdx = 0

                        If String.Compare(lYCurrChar, "KEYFIG", StringComparison.InvariantCulture) = 0 Then
                            lKeyFigFixed = True
                        End If
                    End If

                    If Not lVector.CanIgnore Then
                        lChar = aYDim.GetCharVal(lVector.CharId, lYIdx)
                        If String.IsNullOrEmpty(lVector.ValueId) Then
                            If lChar Is Nothing Then
                                aYDim.SetEmptyCharVal(lVector.CharId, lYIdx)
                            End If
                        ElseIf lChar Is Nothing Then
                            lChar = aCharValList.CreateCharVal(lVector.CharId, lVector.ValueId, If(lVector.IsSet, MyGlobals.SetType.Dynamic, MyGlobals.SetType.None), lVector.IsNode, lVector.HierId, lVector.ParentCharId, False)
                            aYDim.SetCharVal(lChar, lYIdx)
                        ElseIf lChar IsNot CharValDimension.IgnoreCharVal Then
                            If MyGlobals.IsPattern(lVector.ValueId) Then
                                If Not lChar.ValueId Like lVector.ValueId Then
                                    aYDim.SetIgnoreLine(lYIdx)
                                End If
                            ElseIf String.Compare(lChar.ValueId, lVector.ValueId, StringComparison.InvariantCulture) <> 0 Then
                                aYDim.SetIgnoreLine(lYIdx)
                            End If
                        End If

                        If Not String.IsNullOrEmpty(lVector.CompoundChar) Then
                            lCompChar = Me.m_Parent.GetCompChar(lVector.CharId)
                            lChar = aYDim.GetCharVal(lCompChar, lYIdx)

                            If lChar Is Nothing Then
                                lChar = aCharValList.CreateCharVal(lCompChar, lVector.CharId, MyGlobals.SetType.None, False, _
                                                                   String.Empty, String.Empty, False)
                                aYDim.SetCharVal(lChar, lYIdx)
                            ElseIf lChar IsNot CharValDimension.EmptyCharVal Then
                                If MyGlobals.IsPattern(lChar.ValueId) Then
                                    If Not lVector.CompoundChar Like lChar.ValueId Then
                                        aYDim.SetEmptyLine(lYIdx)
                                    Else
                                        lChar = aCharValList.CreateCharVal(lCompChar, lVector.CharId, MyGlobals.SetType.None, False, _
                                                                           String.Empty, String.Empty, False)
                                        aYDim.SetCharVal(lChar, lYIdx)
                                    End If
                                ElseIf String.Compare(lVector.CompoundChar, lChar.ValueId, StringComparison.InvariantCulture) <> 0 Then
                                    aYDim.SetEmptyLine(lYIdx)
                                End If
                            End If
                        End If
                    Else
                        aYDim.SetIgnoreCharVal(lVector.CharId, lYIdx)
                    End If

                    lYIdx += 1
            End Select

        Next

        ' A key figure must come from the fixed part or from an axis; StoreValue has no value
        ' column to read without one.
        If Not lKeyFigFixed Then
            Throw New CSAPConsAccessException() With {.ErrorCode = CSAPConsAccessException.ERR_CAS_NO_KEYFIG}
        End If

        aXDim.SetEmptyCharVals()
        aYDim.SetEmptyCharVals()

        ' lYIdx now equals the Y line count; StoreValue multiplies the X line by it to index
        ' m_Data.
        Me.m_YSize = lYIdx

        ' determine array size and reserve capacity for data cells
        Me.m_Data = New List(Of DataCell)(lXIdx * lYIdx)

        ' A List created with a capacity reports exactly that Capacity, so this adds one Nothing
        ' per grid cell; e.g. 4 X lines and 3 Y lines give slots 0 to 11 that StoreValue can
        ' address directly.
        For indX As Integer = 0 To Me.m_Data.Capacity - 1
            Me.m_Data.Add(Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Replaces characteristics that the parent maps to an alias, for the fixed slots and for all
    ''' variable CharVals. The type letter passed to GetAliases is S for any set, otherwise V
    ''' without hierarchy, N for a hierarchy node and L for other hierarchy values. An alias to
    ''' another characteristic adds a new CharVal of that characteristic as a set item and marks the
    ''' original Alias.
    ''' </summary>
    Private Sub ProcessAliases(ByVal aCharValList As CharValList, ByVal aFixed As IEnumerable(Of CharVal))
        '----- pre conditions ---------------------------------------------------
        If aCharValList Is Nothing Then
            Throw New ArgumentNullException("aCharValList", "Parameter aCharValList is nothing.")
        End If

        If aFixed Is Nothing Then
            Throw New ArgumentNullException("aFixed", "Parameter aFixed is nothing.")
        End If

        '----- initialisation ---------------------------------------------------
        Dim lId As String = Nothing
        Dim lSetType As String = Nothing
        Dim lType As String

        '----- check whether characteristic in fixed part or variable list is an alias
        For Each lChar As CharVal In aFixed
            lType = If(lChar.IsSet = MyGlobals.SetType.None, If(lChar.HierarchyId = String.Empty, "V", If(lChar.IsNode, "N", "L")), "S")
            Me.m_Parent.GetAliases(lChar.CharId, lType, lId, lSetType)

            If Not String.IsNullOrEmpty(lId) Then
                ' Alias to the same characteristic: the value stays, loses hierarchy and parent
                ' data, and becomes a dynamic set only when lSetType is S.
                If String.Compare(lId, lChar.CharId, StringComparison.InvariantCulture) = 0 Then
                    lChar.IsSet = If(String.Compare(lSetType, "S", StringComparison.InvariantCulture) = 0, MyGlobals.SetType.Dynamic, MyGlobals.SetType.None)
                    lChar.HierarchyId = String.Empty
                    lChar.IsNode = False
                    lChar.ParentCharId = String.Empty
                Else
                    ' The new CharVal carries the same ValueId; for Alias CharVals StoreRecord
                    ' later reads the record column of the first set item.
                    Dim lNew As CharVal = aCharValList.CreateCharVal(lId _
                                                  , lChar.ValueId _
                                                  , If(String.Compare(lSetType, "S", StringComparison.InvariantCulture) = 0, MyGlobals.SetType.Dynamic, MyGlobals.SetType.None) _
                                                  , False, String.Empty, String.Empty _
                                                  , String.Compare(lSetType, "S", StringComparison.InvariantCulture) = 0)

                    lChar.AddSetItem(lNew)

                    lChar.IsSet = MyGlobals.SetType.Alias
                End If
            End If
        Next

        ' Same handling for every variable CharVal; here the ids are compared with the = operator
        ' instead of String.Compare.
        For Each lChar As CharVal In aCharValList.GetAllCharVals

            lType = If(lChar.IsSet = MyGlobals.SetType.None, If(lChar.HierarchyId = String.Empty, "V", If(lChar.IsNode, "N", "L")), "S")

            Me.m_Parent.GetAliases(lChar.CharId, lType, lId, lSetType)

            If Not String.IsNullOrEmpty(lId) Then
                If lId = lChar.CharId Then
                    lChar.IsSet = If(String.Compare(lSetType, "S", StringComparison.InvariantCulture) = 0, MyGlobals.SetType.Dynamic, MyGlobals.SetType.None)
                    lChar.HierarchyId = String.Empty
                    lChar.IsNode = False
                    lChar.ParentCharId = String.Empty
                Else
                    Dim lNew As CharVal = aCharValList.CreateCharVal(lId _
                                                  , lChar.ValueId _
                                                  , If(String.Compare(lSetType, "S", StringComparison.InvariantCulture) = 0, MyGlobals.SetType.Dynamic, MyGlobals.SetType.None) _
                                                  , False, String.Empty, String.Empty _
                                                  , String.Compare(lSetType, "S", StringComparison.InvariantCulture) = 0)

                    lChar.AddSetItem(lNew)

                    lChar.IsSet = MyGlobals.SetType.Alias
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes slots never filled or never given a position, then applies inversion once per cell
    ''' after all records were summed. A single Inconsistent cell empties m_Data and fails the load
    ''' with ERR_CAS_AMBIGOUS_SIGNHANDLING, so no partial result is returned.
    ''' </summary>
    Private Sub CompactData()
        ' After removal, list positions no longer equal x * m_YSize + y, so RollupHierarchy and
        ' Result rely on Row and Col.
        Me.m_Data.RemoveAll(Function(p As DataCell) p Is Nothing OrElse p.Col = -1)

        For Each lVal As DataCell In Me.m_Data
            If lVal.SignState = ComputeState.Inconsistent Then
                Me.m_Data.Clear()

                Throw New CSAPConsAccessException() With {.ErrorCode = CSAPConsAccessException.ERR_CAS_AMBIGOUS_SIGNHANDLING}
            End If
            ' Inversion comes after summing: records 5 and 7 on an inverted cell give 12 and then
            ' -12.
            If lVal.IsInverted Then
                lVal.Value = -lVal.Value
            End If
        Next
    End Sub

    ''' <summary>
    ''' Gives each value of a stop characteristic its own layer, numbered 0, 1, 2 in list order, so
    ''' SeperateQueries runs a separate query per value. Characteristics not in aStops keep their
    ''' Layer.
    ''' </summary>
    Private Sub SeperateLayers(ByVal aCharValList As CharValList, ByVal aStops As IEnumerable(Of String))
        '----- pre conditions ---------------------------------------------------
        If aCharValList Is Nothing Then
            Throw New ArgumentNullException("aCharValList", "Parameter aCharValList is nothing")
        End If

        If aStops Is Nothing Then
            Throw New ArgumentNullException("aStops", "Parameter aStops is nothing")
        End If

        '----- set layer numbers ------------------------------------------------
        Dim lLayer As Integer

        For Each lCharVal As KeyValuePair(Of String, IList(Of CharVal)) In aCharValList
            ' A characteristic counts as a stop when its key equals any entry of aStops under
            ' invariant-culture comparison.
            If aStops.Any(Function(p As String) String.Compare(p, lCharVal.Key, StringComparison.InvariantCulture) = 0) Then
                lLayer = 0

                For Each lValue As CharVal In lCharVal.Value
                    lValue.Layer = lLayer
                    lLayer += 1
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Recursive driver of the queries. While aIdx points at an X column, it loops that column's
    ''' layer from 0 to its highest layer, plus -2 when the column holds an empty value, and
    ''' recurses to the next column. Past the last X column it calls itself once with axes and layer
    ''' arrays swapped, so Y columns are enumerated by the same code; past the last swapped column
    ''' it picks matching lines, runs one select and stores each record. Example: X columns with
    ''' highest layers 1 and 0 and one Y column with highest layer 2 give 6 innermost calls.
    ''' </summary>
    Private Sub SeperateQueries(ByVal aXDim As CharValDimension, ByVal aYDim As CharValDimension _
         , ByVal aXLayer As Integer(), ByVal aYLayer As Integer(), ByVal aCharValList As CharValList _
         , ByVal aFixed As IEnumerable(Of CharVal), ByVal aIdx As Integer, ByVal aIsSwapped As Boolean _
         , ByVal aSignHandling As SignHandlingType)

        '----- pre conditions ---------------------------------------------------
        If aXDim Is Nothing Then
            Throw New ArgumentNullException("aXDim", "Parameter aXDim is nothing.")
        End If

        If aYDim Is Nothing Then
            Throw New ArgumentNullException("aYDim", "Parameter aYDim is nothing.")
        End If

        If aXLayer Is Nothing Then
            Throw New ArgumentNullException("aXLayer", "Parameter aXLayer is nothing.")
        End If

        If aYLayer Is Nothing Then
            Throw New ArgumentNullException("aYLayer", "Parameter aYLayer is nothing.")
        End If

        If aCharValList Is Nothing Then
            Throw New ArgumentNullException("aCharValList", "Parameter aCharValList is nothing.")
        End If

        If aFixed Is Nothing Then
            Throw New ArgumentNullException("aFixed", "Parameter aFixed is nothing.")
        End If

        '----- initialisation ---------------------------------------------------
        Dim lX As Integer
        Dim lCheckYLayer As Boolean
        Dim lLayer As Integer
        Dim lSelectStmt As String
        Dim lRS As Access.Dao.Recordset = Nothing
        Dim lField As Access.Dao.Field
        Dim lStrBuild As New Text.StringBuilder()

        '----- while X-dimension execute cartesian product ----------------------
        If aIdx > aXDim.Count - 1 Then
            If aIsSwapped Then
                '** inner most loop
                ' set the flag to Ignore_Invalid for all CharVal's in aCharValList
                For Each lCharVal As CharVal In aCharValList.GetAllCharVals()
                    ' The CharVal objects are shared by all layer combinations, so their flags are
                    ' reset on each innermost call before the matching lines are marked.
                    lCharVal.Flag = MyGlobals.FlagUseMatchesType.Ignore_Invalid
                Next

                ' set the flag for all CharVal's in aFixed to Use_Unknown_NoMatch
                ' only if flag not equal to ignore
                For Each lCharVal As CharVal In aFixed.Where(Function(p As CharVal) Not p Is CharValDimension.IgnoreCharVal)
                    If lCharVal.IsSet = MyGlobals.SetType.Alias Then
                        lCharVal.SetIgnoreForSet(MyGlobals.FlagUseMatchesType.Aliased_Matches)
                        lCharVal.Flag = MyGlobals.FlagUseMatchesType.Use_Unknown_NoMatch
                    Else
                        lCharVal.SetIgnore(MyGlobals.FlagUseMatchesType.Use_Unknown_NoMatch)
                    End If
                Next

                '** inner most loop start
                '   initialize
                '   cartesian product on Y-dimension
                Dim lXAllLines(aXDim(0).Count - 1) As Boolean
                Dim lYAllLines() As Boolean

                ' stays true as long as no line of the X dimension matches the current layers
                lCheckYLayer = True

                ' loop over all possible vector
                For lIdx As Integer = 0 To aXDim(0).Count - 1
                    ' check whether every value of the line belongs to the current layer
                    For lX = 0 To aXDim.Count - 1
                        ' A line matches when every column's value has the layer chosen for that
                        ' column; lX reaches Count only if no Exit For happened. Example: chosen
                        ' layers 1 and 0 match a line whose values have layers 1 and 0, while a
                        ' line with layers 0 and 0 exits at lX = 0.
                        If aXDim(lX)(lIdx).Layer <> aXLayer(lX) Then
                            Exit For
                        End If
                    Next

                    ' a line found
                    If lX = aXDim.Count Then
                        lXAllLines(lIdx) = True

                        ' set the flags to Use
                        For lX = 0 To aXDim.Count - 1
                            ' Values with a negative Layer keep Ignore_Invalid. Alias values flag
                            ' their set items Aliased_Matches while the alias itself is marked
                            ' Use_Unknown_NoMatch.
                            If aXDim(lX)(lIdx).Layer >= 0 Then
                                If aXDim(lX)(lIdx).IsSet = MyGlobals.SetType.Alias Then
                                    aXDim(lX)(lIdx).SetIgnoreForSet(MyGlobals.FlagUseMatchesType.Aliased_Matches)
                                    aXDim(lX)(lIdx).Flag = MyGlobals.FlagUseMatchesType.Use_Unknown_NoMatch
                                Else
                                    aXDim(lX)(lIdx).SetIgnore(MyGlobals.FlagUseMatchesType.Use_Unknown_NoMatch)
                                End If
                            End If
                        Next

                        lCheckYLayer = False
                    End If
                Next

                ' Y lines are examined only when some X line matched; otherwise this combination
                ' produces no query.
                If Not lCheckYLayer Then
                    ' stays true as long as no line of the Y dimension matches the current layers
                    lCheckYLayer = True

                    ' loop over all possible vector
                    ReDim lYAllLines(aYDim(0).Count - 1)
                    For lIdx As Integer = 0 To aYDim(0).Count - 1
                        ' check whether every value of the line belongs to the current layer
                        For lX = 0 To aYDim.Count - 1
                            If aYDim(lX)(lIdx).Layer <> aYLayer(lX) Then
                                Exit For
                            End If
                        Next

                        ' a line found
                        If lX = aYDim.Count Then
                            lYAllLines(lIdx) = True

                            ' set the flags to Use
                            For lX = 0 To aYDim.Count - 1
                                If aYDim(lX)(lIdx).Layer >= 0 Then
                                    If aYDim(lX)(lIdx).IsSet = MyGlobals.SetType.Alias Then
                                        aYDim(lX)(lIdx).SetIgnoreForSet(MyGlobals.FlagUseMatchesType.Aliased_Matches)
                                        aYDim(lX)(lIdx).Flag = MyGlobals.FlagUseMatchesType.Use_Unknown_NoMatch
                                    Else
                                        aYDim(lX)(lIdx).SetIgnore(MyGlobals.FlagUseMatchesType.Use_Unknown_NoMatch)
                                    End If
                                End If
                            Next

                            lCheckYLayer = False
                        End If
                    Next


                    ' lines found for X- and Y-dimension
                    If Not lCheckYLayer Then
                        '        check whether aFixed contains a characteristic expanded in a CharVal object by dynamic set
                        '        remove all alias in CharVal objects where aliases leads to redudancy in combination with a fixed key
                        '        expand the aCharValList by dynamic set
                        '        execute SQL statement
                        '        store records

                        ' aFixed plus additional CharVal's add aCharValList
                        Me.ExpandDynamicSets(aFixed, aCharValList)

                        ' remove all aliased items where real characteristics appears
                        ' set the fixed characteristics to ignore which are delayed full set 
                        lCheckYLayer = aCharValList.FilterFixed(aFixed, aCharValList)

                        ' lCheckYLayer now holds the result of FilterFixed; True ends this
                        ' combination without a query.
                        If Not lCheckYLayer Then

                            ' adjust lines, i.e. look for empty lines which we can ignore
                            For lIdx As Integer = 0 To aXDim(0).Count - 1
                                ' After set expansion, a line with a non-empty value still flagged
                                ' Ignore_Invalid is dropped. lLayer serves as the column index and
                                ' stays below Count only when the loop exited early.
                                If lXAllLines(lIdx) Then
                                    For lLayer = 0 To aXDim.Count - 1
                                        If Not String.IsNullOrEmpty(aXDim(lLayer)(lIdx).ValueId) _
                                             AndAlso aXDim(lLayer)(lIdx).Flag = MyGlobals.FlagUseMatchesType.Ignore_Invalid Then
                                            ' return field for value is invalid
                                            Exit For
                                        End If
                                    Next

                                    ' invalid for
                                    If lLayer < aXDim.Count Then
                                        lXAllLines(lIdx) = False
                                    End If
                                End If
                            Next

                            ' the same for the lYAllLines
                            For lIdx As Integer = 0 To aYDim(0).Count - 1
                                If lYAllLines(lIdx) Then
                                    For lLayer = 0 To aYDim.Count - 1
                                        If Not String.IsNullOrEmpty(aYDim(lLayer)(lIdx).ValueId) _
                                             AndAlso aYDim(lLayer)(lIdx).Flag = MyGlobals.FlagUseMatchesType.Ignore_Invalid Then
                                            ' return field for value is invalid
                                            Exit For
                                        End If
                                    Next

                                    ' invalid for
                                    If lLayer < aYDim.Count Then
                                        lYAllLines(lIdx) = False
                                    End If
                                End If
                            Next

                            ' build select values
                            lSelectStmt = Me.m_Parent.BuildSelectStmt(aCharValList, aFixed, aSignHandling)

                            ' An empty statement from the parent means there is nothing to select
                            ' for this combination.
                            If Not String.IsNullOrEmpty(lSelectStmt) Then
                                If GAXL.m_Logger.IsDebugEnabled Then
                                    GAXL.m_Logger.Debug("SQL Select *******************************************************")
                                    GAXL.m_Logger.Debug(lSelectStmt)
                                End If

                                ' execute query
                                MyGlobals.ProfileStart(5)
                                lRS = Me.m_DB.OpenRecordset(lSelectStmt)
                                MyGlobals.ProfileStop(5)

                                ' store record
                                Do While Not lRS.EOF
                                    If GAXL.m_Logger.IsDebugEnabled Then
                                        lStrBuild.Clear()
                                        lStrBuild.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "Record {0} ", lRS.AbsolutePosition)

                                        For Each lField In lRS.Fields
                                            lStrBuild.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "({0},{1}) ", lField.Name, lField.Value.ToString())
                                        Next

                                        GAXL.m_Logger.Debug(lStrBuild.ToString())
                                    End If

                                    MyGlobals.ProfileStart(6)
                                    ' This runs in the swapped frame, where aYDim is the original
                                    ' X axis. Passing aYDim and lYAllLines first restores X and Y
                                    ' order for StoreRecord and for the cell indices.
                                    Me.StoreRecord(lRS, aYDim, aXDim, aFixed, aCharValList, lYAllLines, lXAllLines, aSignHandling)
                                    MyGlobals.ProfileStop(6)

                                    ' go to next record
                                    lRS.MoveNext()
                                Loop
                                lRS.Close()
                            End If
                        End If
                    End If
                End If
            Else
                'swap
                Me.SeperateQueries(aYDim, aXDim, aYLayer, aXLayer, aCharValList, aFixed, 0 _
                                   , True, aSignHandling)
            End If
        Else
            '** loop over all lines of X-dimension
            '   initialize
            lLayer = -1
            ' lCheckYLayer records here that the column contains an EmptyCharVal.
            lCheckYLayer = False

            For lIdx As Integer = 0 To aXDim(aIdx).Count - 1
                ' Highest layer in the column, starting from -1 so a column whose values all have
                ' negative layers runs no layer loop. Example: layers 0, 2, 1 give recursion with
                ' layers 0, 1 and 2.
                If aXDim(aIdx)(lIdx).Layer > lLayer Then
                    lLayer = aXDim(aIdx)(lIdx).Layer
                End If

                If aXDim(aIdx)(lIdx) Is CharValDimension.EmptyCharVal Then
                    lCheckYLayer = True
                End If
            Next

            '** inner most loop
            For lIdx As Integer = 0 To lLayer
                aXLayer(aIdx) = lIdx

                Me.SeperateQueries(aXDim, aYDim, aXLayer, aYLayer, aCharValList, aFixed, aIdx + 1, aIsSwapped, aSignHandling)
            Next

            ' handle layer -2 which ignores the characteristic
            If lCheckYLayer Then
                ' An extra pass with layer -2 matches the lines whose value in this column has
                ' Layer -2; it runs only for columns holding an EmptyCharVal.
                aXLayer(aIdx) = -2

                Me.SeperateQueries(aXDim, aYDim, aXLayer, aYLayer, aCharValList, aFixed, aIdx + 1, aIsSwapped, aSignHandling)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Assigns one record to grid cells. It takes key figure and RITEM defaults from the fixed
    ''' part, narrows copies of the line masks to the lines whose values match the record, column by
    ''' column for each axis, and then combines every surviving X line with every surviving Y line,
    ''' letting line values override key figure, RITEM and dominance before calling StoreValue.
    ''' </summary>
    Private Sub StoreRecord(ByVal aRS As Access.Dao.Recordset, ByVal aXDim As CharValDimension _
                            , ByVal aYDim As CharValDimension, ByVal aFixed As IEnumerable(Of CharVal) _
                            , ByVal aCharVal As CharValList, ByVal aXAllLines As Boolean(), ByVal aYAllLines As Boolean() _
                            , ByVal aSignHandling As SignHandlingType)
        '----- pre conditions ---------------------------------------------------
        If aRS Is Nothing Then
            Throw New ArgumentNullException("aRS", "Parameter aRS is nothing.")
        End If

        If aXDim Is Nothing Then
            Throw New ArgumentNullException("aXDim", "Parameter aXDim is nothing.")
        End If

        If aYDim Is Nothing Then
            Throw New ArgumentNullException("aYDim", "Parameter aYDim is nothing.")
        End If

        If aFixed Is Nothing Then
            Throw New ArgumentNullException("aFixed", "Parameter aFixed is nothing.")
        End If

        If aCharVal Is Nothing Then
            Throw New ArgumentNullException("aCharVal", "Parameter aCharVal is nothing.")
        End If

        If aXAllLines Is Nothing Then
            Throw New ArgumentNullException("aXAllLines", "Parameter aXAllLines is nothing.")
        End If

        If aYAllLines Is Nothing Then
            Throw New ArgumentNullException("aYAllLines", "Parameter aYAllLines is nothing.")
        End If

        '----- initialisation ---------------------------------------------------
        Dim lX, lY, lIdx As Integer
        Dim lFlag As MyGlobals.FlagUseMatchesType
        Dim lLineDominantX, lLineDominantY, lCellDominantX, lCellDominantY, lAct As Boolean
        Dim lValueId As String
        Dim lFixedXAllLines(aXAllLines.Length - 1) As Boolean
        Dim lFixedYAllLines(aYAllLines.Length - 1) As Boolean
        Dim lKeyfig As CharVal = Nothing
        Dim lXKeyFig As CharVal = Nothing
        Dim lYKeyFig As CharVal = Nothing
        Dim lXRitem As CharVal = Nothing
        Dim lYRitem As CharVal = Nothing
        Dim lItem As CharVal = Nothing


        ' The masks are copied because they are narrowed per record, while SeperateQueries reuses
        ' the originals for every record of the same query.
        aXAllLines.CopyTo(lFixedXAllLines, 0)
        aYAllLines.CopyTo(lFixedYAllLines, 0)

        ' ritem 
        Dim lIsDominantX As Boolean = True
        Dim lIsDominantY As Boolean = True

        ' store fixed keyfigure
        For Each lFixedChar As CharVal In aFixed
            ' A fixed KEYFIG or RITEM becomes the default for every cell of this record; line
            ' values override it in pass 2. For a fixed RITEM set, Matches decides dominance.
            If String.Compare(lFixedChar.CharId, "KEYFIG", StringComparison.InvariantCulture) = 0 Then
                lKeyfig = lFixedChar
            ElseIf String.Compare(lFixedChar.CharId, "RITEM", StringComparison.InvariantCulture) = 0 Then
                lItem = lFixedChar

                If lFixedChar.HasSetItem AndAlso lFixedChar IsNot CharValDimension.IgnoreCharVal _
                        Then
                    ' check whether a set exist
                    If MyGlobals.ContainsField(aRS, lFixedChar.CharIdAccess) Then
                        lValueId = MyGlobals.GetString(aRS.Fields(lFixedChar.CharIdAccess)).Trim()
                    Else
                        lValueId = String.Empty
                    End If

                    lFixedChar.Matches(lValueId)

                    ' lIsDominantX becomes StoreValue's aCanAssign and lIsDominantY its
                    ' aIsDominant. A dominant match with IsSet above zero keeps this record's sign
                    ' but stops it from adding a value; a non-dominant match leaves sign handling
                    ' to StoreValue's normal rules.
                    If lFixedChar.Flag = MyGlobals.FlagUseMatchesType.Dominant Then
                        ' check whether consolidation inverse, this is always Dimension.FIX
                        If lFixedChar.IsSet > 0 Then
                            lIsDominantX = False
                        End If

                        lIsDominantY = True
                    Else
                        lIsDominantY = False
                    End If
                End If
            End If
        Next

        ' foreach keyfigure set flag 
        ' pass 1
        ' evaluating whether it is possible to assign this line
        For indX As Integer = 0 To aXDim.Count - 1
            ' Columns whose base characteristic is KEYFIG are skipped, since key figures choose
            ' the value column and are not matched against record fields. For Alias columns the
            ' record field is the first set item's column.
            Dim lBaseChar As CharVal = aXDim.GetBaseCharVal(indX)

            If String.Compare(lBaseChar.CharId, "KEYFIG", StringComparison.InvariantCulture) <> 0 Then
                If lBaseChar.IsSet = MyGlobals.SetType.Alias Then
                    ' retrieve value
                    ' for a set the name of the columns differs, get the first one
                    If MyGlobals.ContainsField(aRS, lBaseChar.SetItems.ElementAt(0).CharIdAccess) Then
                        lValueId = MyGlobals.GetString(aRS.Fields(lBaseChar.SetItems.ElementAt(0).CharIdAccess)).Trim
                    Else
                        lValueId = String.Empty
                    End If
                Else
                    If MyGlobals.ContainsField(aRS, lBaseChar.CharIdAccess) Then
                        lValueId = MyGlobals.GetString(aRS.Fields(lBaseChar.CharIdAccess)).Trim
                    Else
                        lValueId = String.Empty
                    End If
                End If

                ' all lines are ignore
                For indY As Integer = 0 To aXDim(0).Count - 1
                    ' Flags are reset because the CharVals are shared across records; each value
                    ' must be matched against this record anew.
                    aXDim(indX)(indY).SetIgnore(MyGlobals.FlagUseMatchesType.Use_Unknown_NoMatch)
                Next

                ' loop through line information
                For indY As Integer = 0 To aXDim(0).Count - 1
                    ' check whether line is accessible
                    If lFixedXAllLines(indY) Then
                        ' An empty value only fits a record whose field is empty or missing; any
                        ' other value must match through Matches, and one failing value drops the
                        ' whole line.
                        If aXDim(indX)(indY) Is CharValDimension.EmptyCharVal Then
                            ' empty value fit
                            If Not String.IsNullOrEmpty(lValueId) Then
                                lFixedXAllLines(indY) = False
                            End If
                        Else
                            ' matches
                            If aXDim(indX)(indY).Flag = MyGlobals.FlagUseMatchesType.Use_Unknown_NoMatch Then
                                aXDim(indX)(indY).Matches(lValueId)
                            End If

                            ' if one value do not match, disable the full line
                            If aXDim(indX)(indY).Flag = MyGlobals.FlagUseMatchesType.Use_Unknown_NoMatch Then
                                lFixedXAllLines(indY) = False
                            End If
                        End If
                    End If
                Next
            End If
        Next

        ' foreach keyfigure set flag 
        ' pass 1
        ' evaluating whether it is possible to assign this line
        For indY As Integer = 0 To aYDim.Count - 1
            Dim lBaseChar As CharVal = aYDim.GetBaseCharVal(indY)

            If lBaseChar.CharId <> "KEYFIG" Then
                If lBaseChar.IsSet = MyGlobals.SetType.Alias Then
                    ' retrieve value
                    ' for a set the name of the columns differs, get the first one
                    If MyGlobals.ContainsField(aRS, lBaseChar.SetItems.ElementAt(0).CharIdAccess) Then
                        lValueId = MyGlobals.GetString(aRS.Fields(lBaseChar.SetItems.ElementAt(0).CharIdAccess)).Trim
                    Else
                        lValueId = String.Empty
                    End If
                Else
                    If MyGlobals.ContainsField(aRS, lBaseChar.CharIdAccess) Then
                        lValueId = MyGlobals.GetString(aRS.Fields(lBaseChar.CharIdAccess)).Trim
                    Else
                        lValueId = String.Empty
                    End If
                End If

                ' all lines are ignore
                For indX As Integer = 0 To aYDim(0).Count - 1
                    aYDim(indY)(indX).SetIgnore(MyGlobals.FlagUseMatchesType.Use_Unknown_NoMatch)
                Next

                ' loop through line information
                For indX As Integer = 0 To aYDim(0).Count - 1
                    ' check whether line is accessible
                    If lFixedYAllLines(indX) Then
                        If aYDim(indY)(indX) Is CharValDimension.EmptyCharVal Then
                            ' empty value fit
                            If Not String.IsNullOrEmpty(lValueId) Then
                                lFixedYAllLines(indX) = False
                            End If
                        Else
                            ' matches
                            If aYDim(indY)(indX).Flag = MyGlobals.FlagUseMatchesType.Use_Unknown_NoMatch Then
                                aYDim(indY)(indX).Matches(lValueId)
                            End If

                            ' if one value do not match, disable the full line
                            If aYDim(indY)(indX).Flag = MyGlobals.FlagUseMatchesType.Use_Unknown_NoMatch Then
                                lFixedYAllLines(indX) = False
                            End If
                        End If
                    End If
                Next
            End If
        Next

        ' pass 2
        ' for each line which could be used...
        For lX = 0 To aXDim(0).Count - 1
            ' Pass 2: key figure and RITEM resolve from the fixed part, then the X line, then the
            ' Y line, the later one winning. Example: fixed KEYFIG A and an X line KEYFIG B give
            ' B, unless the Y line has KEYFIG C.
            If lFixedXAllLines(lX) Then
                ' ... retrieve the key ...
                lXKeyFig = lKeyfig
                lXRitem = lItem
                lLineDominantX = lIsDominantX
                lLineDominantY = lIsDominantY
                lAct = True

                ' ... values ...
                For lIdx = 0 To aXDim.Count - 1
                    If aXDim(lIdx)(lX).CharId = "KEYFIG" Then
                        lXKeyFig = aXDim(lIdx)(lX)
                    ElseIf aXDim(lIdx)(lX) IsNot CharValDimension.EmptyCharVal Then
                        lFlag = aXDim(lIdx)(lX).Flag

                        ' ... and flag (which is "use_...")
                        ' value does not match the line
                        If lFlag = MyGlobals.FlagUseMatchesType.Use_Unknown_NoMatch Then
                            ' A value still flagged Use_Unknown_NoMatch rejects the whole X line
                            ' for this record.
                            lAct = False
                            Exit For
                        Else
                            If aXDim(lIdx)(lX).CharId = "RITEM" Then
                                lXRitem = aXDim(lIdx)(lX)

                                ' retrieve this line
                                If lFlag = MyGlobals.FlagUseMatchesType.Aliased_Matches Then
                                    lLineDominantY = False
                                Else
                                    ' check whether consolidation inverse, this is always Dimension.FIX
                                    If aXDim(lIdx)(lX).IsSet > 0 Then
                                        lLineDominantX = False
                                    End If

                                    lLineDominantY = True
                                End If

                            End If
                        End If
                    End If
                Next

                ' ...check whether it is possible to read value
                If lAct Then
                    ' for all y-value
                    For lY = 0 To aYDim(0).Count - 1
                        ' ignore y-value where align for it's corresponding line is failed 
                        If lFixedYAllLines(lY) Then
                            ' analyse this line wheter in combination with the key possible
                            lCellDominantX = lLineDominantX
                            ' Each Y line starts from the X line's results, so Y values can only
                            ' override them.
                            lCellDominantY = lLineDominantY
                            lYKeyFig = lXKeyFig
                            lYRitem = lXRitem
                            lAct = True

                            For lIdx = 0 To aYDim.Count - 1
                                If aYDim(lIdx)(lY).CharId = "KEYFIG" Then
                                    lYKeyFig = aYDim(lIdx)(lY)
                                ElseIf aYDim(lIdx)(lY) IsNot CharValDimension.EmptyCharVal Then
                                    lFlag = aYDim(lIdx)(lY).Flag

                                    If lFlag = MyGlobals.FlagUseMatchesType.Use_Unknown_NoMatch Then
                                        lAct = False
                                        Exit For
                                    Else
                                        If aYDim(lIdx)(lY).CharId = "RITEM" Then
                                            lYRitem = aYDim(lIdx)(lY)

                                            ' retrieve this line
                                            If lFlag = MyGlobals.FlagUseMatchesType.Aliased_Matches Then
                                                lCellDominantY = False
                                            Else
                                                ' check whether consolidation inverse, this is always Dimension.FIX
                                                If aYDim(lIdx)(lY).IsSet > 0 Then
                                                    lCellDominantX = False
                                                End If

                                                lCellDominantY = True
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                            ' get value
                            If lAct Then
                                ' Positional mapping: lCellDominantX goes to aCanAssign and
                                ' lCellDominantY to aIsDominant.
                                Me.StoreValue(lX, lY, lYKeyFig, aRS, aFixed, lCellDominantX, lCellDominantY, aSignHandling, lYRitem)
                            End If
                        End If
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Accumulates one record into cell (aX, aY), creating the cell on first use. The sign state is
    ''' always updated, the value only when aCanAssign is True. The key figure's record column is
    ''' named by its ValueId, or by each set item's ValueId when the key figure is a set, whose
    ''' columns are summed.
    ''' </summary>
    Private Sub StoreValue(ByVal aX As Integer, ByVal aY As Integer, ByVal aKeyfig As CharVal, ByVal aRS As Access.Dao.Recordset, ByVal aFixed As IEnumerable(Of CharVal), ByVal aCanAssign As Boolean, ByVal aIsDominant As Boolean, ByVal aSignHandling As SignHandlingType, ByVal aItem As CharVal)
        If aRS Is Nothing Then
            Throw New ArgumentNullException("aRS", "Parameter aRS is nothing.")
        End If

        If aFixed Is Nothing Then
            Throw New ArgumentNullException("aFixed", "Parameter aFixed is nothing.")
        End If

        ' aItem is the resolved RITEM CharVal, so each record needs a RITEM from the fixed part or
        ' a line; without one this throws and Load records the message in m_Exception.
        If aItem Is Nothing Then
            Throw New ArgumentNullException("aItem", "Parameter aItem is nothing.")
        End If

        ' nothing could be done if there no keyfigure available
        If aKeyfig IsNot Nothing Then
            ' Same layout as the m_Data allocation: with m_YSize = 3, aX = 2 and aY = 1 the index
            ' is 7.
            Dim lIdx As Integer = aX * Me.m_YSize + aY
            ' The select must contain a $INVERT column; Null or 0 means not inverted.
            Dim lInvert As Boolean = Not MyGlobals.IsDBNull(aRS.Fields("$INVERT")) AndAlso MyGlobals.GetInt32(aRS.Fields("$INVERT")) <> 0

            If m_Data(lIdx) Is Nothing Then
                m_Data(lIdx) = New DataCell
            End If

            Dim lValue As Double
            Dim lItem As String

            With m_Data(lIdx)
                ' A dominant record always wins: it sets Dominant and overwrites the inversion, so
                ' among several dominant records the last one decides.
                If aIsDominant Then
                    .SignState = ComputeState.Dominant
                    .IsInverted = lInvert
                Else
                    ' First non-dominant record: the two listed sign handling modes take the
                    ' record's $INVERT flag, other modes look the record up in the sign table
                    ' first.
                    If .SignState = ComputeState.Unknown Then
                        If aSignHandling = SignHandlingType.AUTO_CONSOLIDATION _
                             OrElse aSignHandling = SignHandlingType.ATTRIBUTE_TABLE Then
                            .SignState = ComputeState.Consistent
                            .IsInverted = lInvert
                        ElseIf Not Me.m_RSSign Is Nothing Then
                            ' The criteria combine every sign-table field except Invert: ITEM is
                            ' compared with the RITEM value, other fields with the record column
                            ' of the same name. Example: fields ITEM and F give ITEM= "v1" AND F=
                            ' "v2".
                            Me.m_StringBuilder.Clear()
                            For Each lField As Access.Dao.Field In Me.m_RSSign.Fields
                                If String.Compare(lField.Name, "Invert", StringComparison.InvariantCulture) <> 0 Then
                                    If String.Compare(lField.Name, "ITEM", StringComparison.InvariantCulture) = 0 Then
                                        lItem = aItem.ValueId
                                    Else
                                        Try
                                            lItem = MyGlobals.GetString(aRS.Fields(lField.Name))
                                        Catch ex As Exception
                                            ' assuming beeing in group $TOTAL$
                                            lItem = "NNNN"
                                        End Try
                                    End If


                                    If Me.m_StringBuilder.Length > 0 Then
                                        Me.m_StringBuilder.Append(" AND ")
                                    End If

                                    Me.m_StringBuilder.Append(lField.Name)
                                    Me.m_StringBuilder.Append("= """)
                                    Me.m_StringBuilder.Append(EscapeCriteria(lItem))
                                    Me.m_StringBuilder.Append("""")
                                End If
                            Next

                            Me.m_RSSign.FindFirst(Me.m_StringBuilder.ToString())

                            ' A sign-table hit makes the cell Dominant with the table's invert
                            ' value; without a hit the block below falls back to the record's own
                            ' flag.
                            If Not Me.m_RSSign.NoMatch Then
                                .IsInverted = MyGlobals.GetInt32(Me.m_RSSign.Fields("invert")) <> 0
                                .SignState = ComputeState.Dominant
                            End If
                        End If

                        If .SignState = ComputeState.Unknown Then
                            .SignState = ComputeState.Consistent
                            .IsInverted = lInvert
                        End If

                    ' Later non-dominant records must agree with the first; one differing flag
                    ' marks the cell Inconsistent, and CompactData then fails the load. A Dominant
                    ' cell ignores them.
                    ElseIf .SignState = ComputeState.Consistent Then
                        If .IsInverted <> lInvert Then
                            .SignState = ComputeState.Inconsistent
                        End If
                    End If
                End If

                ' Without aCanAssign the cell only tracks sign; Row and Col stay -1 unless another
                ' record assigns it.
                If aCanAssign Then
                    .Row = aY
                    .Col = aX

                    If Not aKeyfig.HasSetItem Then
                        ' get unit
                        If .Decimals = 0 Then
                            ' The unit is computed from the record and the fixed values while
                            ' Decimals is 0, and kept once it has nonzero decimals.
                            .Unit = Me.m_Parent.ComputeUnit(aRS _
                                                  , aKeyfig.ValueId _
                                                  , aFixed)
                            .Decimals = Me.m_Parent.GetDecimals(.Unit)
                        End If

                        ' get value
                        lValue = 0

                        ' A Null key figure counts as 0 but still marks the cell as assigned.
                        If Not MyGlobals.IsDBNull(aRS.Fields(aKeyfig.ValueId)) Then
                            lValue = MyGlobals.GetDouble(aRS.Fields(aKeyfig.ValueId))
                        End If
                    Else
                        ' get unit
                        If .Decimals = 0 Then
                            ' The first set item decides the unit. A later item yielding a
                            ' different unit string fails the load with ERR_CAS_CHAR_IS_NOT_SUMMABLE.
                            For Each lCharVal As CharVal In aKeyfig.SetItems
                                lItem = Me.m_Parent.ComputeUnit(aRS _
                                                                   , lCharVal.ValueId _
                                                                   , aFixed)

                                ' The unit comparison only applies once Decimals is nonzero; while
                                ' an item's unit has 0 decimals, the next item's unit simply
                                ' replaces it.
                                If .Decimals <> 0 Then
                                    If String.Compare(.Unit, lItem, StringComparison.InvariantCulture) <> 0 Then
                                        Throw New CSAPConsAccessException() With {.ErrorCode = CSAPConsAccessException.ERR_CAS_CHAR_IS_NOT_SUMMABLE _
                                                , .Parameter = Me.m_Parent.CAspectDefinition(lCharVal.CharId, True)}
                                    End If
                                End If

                                If .Decimals = 0 Then
                                    .Unit = lItem
                                    .Decimals = Me.m_Parent.GetDecimals(.Unit)
                                End If
                            Next
                        End If

                        ' get value
                        lValue = 0

                        ' The cell value is the sum of all set item columns; Null columns are
                        ' skipped.
                        For Each lSetItem As CharVal In aKeyfig.SetItems
                            If Not MyGlobals.IsDBNull(aRS.Fields(lSetItem.ValueId)) Then
                                lValue = lValue + MyGlobals.GetDouble(aRS.Fields(lSetItem.ValueId))
                            End If
                        Next
                    End If

                    ' assign value
                    If .Decimals = 2 Then
                        ' Values are kept as integers scaled by 10 ^ Decimals. Example: 12.345
                        ' with 2 decimals adds 1234.5, and Result later converts the total with
                        ' CLng.
                        lValue = lValue * 100
                    ElseIf .Decimals = 3 Then
                        lValue = lValue * 1000
                    ElseIf .Decimals = 1 Then
                        lValue = lValue * 10
                    ElseIf .Decimals > 3 Then
                        lValue = lValue * 10 ^ .Decimals
                    End If

                    ' Adds to the cell across records and across the separate layer queries that
                    ' reach the same position.
                    .Value += lValue
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Prepares a value for a double-quoted DAO criteria literal by doubling embedded quotes, e.g.
    ''' a"b becomes a""b; Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function EscapeCriteria(ByVal aValue As String) As String
        If aValue Is Nothing Then
            Return String.Empty
        End If

        Return aValue.Replace("""", """""")
    End Function

    ''' <summary>
    ''' Expands patterns and sets before any data query. Known single values, meaning plain fixed
    ''' values and variable characteristics with exactly one plain value, become bindings for query
    ''' parameters. Every variable CharVal and then every fixed CharVal is expanded: patterns by
    ''' GetPattern, plain values by GetImplicitSet, dynamic sets by GetSet. Characteristics that a
    ''' parameter needs but no binding supplies are collected in lStops and get one layer per value
    ''' at the end.
    ''' </summary>
    Private Sub ExpandFixedSets(ByVal aFixed As IEnumerable(Of CharVal), ByVal aCharValList As CharValList)
        If aFixed Is Nothing Then
            Throw New ArgumentNullException("aFixed", "Parameter aFixed is nothing")
        End If

        If aCharValList Is Nothing Then
            Throw New ArgumentNullException("aCharValList", "Parameter aCharValList is nothing")
        End If

        ' The capacity is only a size hint taken from the aspect definition's row count.
        Dim lBindings As New List(Of CCharIdValueId)(Me.m_Parent.CAspectDefinition.RowCount)

        ' get all fixed values
        Dim lStops As New HashSet(Of String)(StringComparer.InvariantCulture)
        Dim lNewB As CCharIdValueId

        ' Sets and IgnoreCharVal give no bindings, since they stand for no single value.
        For Each lBind As CharVal In (From p As CharVal In aFixed _
                                     Where p IsNot CharValDimension.IgnoreCharVal AndAlso p.IsSet = MyGlobals.SetType.None)
            lNewB = New CCharIdValueId With {.CharId = lBind.CharId, .ValueId = lBind.ValueId}
            lBindings.Add(lNewB)
        Next

        ' get all values from the CharValList which are not expanded by a set
        For Each lBind As KeyValuePair(Of String, IList(Of CharVal)) In aCharValList
            If lBind.Value.Count = 1 AndAlso lBind.Value.ElementAt(0).IsSet = MyGlobals.SetType.None Then
                lNewB = New CCharIdValueId With {.CharId = lBind.Value.ElementAt(0).CharId, .ValueId = lBind.Value.ElementAt(0).ValueId}
                lBindings.Add(lNewB)
            End If
        Next

        ' expand CharValList
        For Each lChar As CharVal In aCharValList.GetAllCharVals()

            ' check whether certain characteristic needs to expand or not
            If lChar.IsSet = MyGlobals.SetType.None Then
                ' pattern
                If MyGlobals.IsPattern(lChar.ValueId) Then
                    Me.GetPattern(lChar, aCharValList)
                Else
                    ' get all values for the implicit set
                    Me.GetImplicitSet(lChar, lChar.ValueId, aCharValList, lBindings, lStops)
                End If
            ElseIf lChar.IsSet = MyGlobals.SetType.Dynamic Then
                ' get all values for the set
                Me.GetSet(lChar, aCharValList, lBindings, lStops)
            End If
        Next

        ' check whether the referenced dynamic set is already expanded
        For Each lChar As CharVal In aFixed.Where(Function(p As CharVal) Not p Is CharValDimension.IgnoreCharVal)
            With lChar
                ' A fixed plain value that turns out to be an implicit set is also inserted into
                ' the variable list, which ExpandDynamicSets, FilterFixed and the select build
                ' receive later.
                If .IsSet = MyGlobals.SetType.None Then
                    ' pattern
                    If MyGlobals.IsPattern(.ValueId) Then
                        Me.GetPattern(lChar, aCharValList)
                    ElseIf Me.GetImplicitSet(lChar, .ValueId, aCharValList, lBindings, lStops) Then
                        ' the set is expanded, add it to the variable list
                        aCharValList.InsertCharVal(lChar)
                    End If
                ElseIf .IsSet = MyGlobals.SetType.Dynamic Then
                    ' all values for the set
                    Me.GetSet(lChar, aCharValList, lBindings, lStops)
                End If
            End With
        Next

        ' set layer for stop values
        If lStops.Count > 0 Then
            ' Layers are assigned only when at least one characteristic could not be bound.
            Me.SeperateLayers(aCharValList, lStops)
        End If
    End Sub

    ''' <summary>
    ''' Runs for each layer combination just before its query. The bindings now also include the
    ''' variable values flagged for this combination (Use_Unknown_NoMatch), so sets postponed as
    ''' Dynamic can be expanded with them. lStops is local here, so stops found at this stage create
    ''' no new layers.
    ''' </summary>
    Private Sub ExpandDynamicSets(ByVal aFixed As IEnumerable(Of CharVal), ByVal aCharValList As CharValList)
        If aFixed Is Nothing Then
            Throw New ArgumentNullException("aFixed", "Parameter aFixed is nothing.")
        End If

        If aCharValList Is Nothing Then
            Throw New ArgumentNullException("aCharValList", "Parameter aCharValList is nothing.")
        End If

        ' initialize
        Dim lBindings As New List(Of CCharIdValueId)(Me.m_Parent.CAspectDefinition.RowCount)

        ' get all fixed values not expanded by a set
        Dim lStops As New HashSet(Of String)(StringComparer.InvariantCulture)

        For Each lBind As CharVal In (From p As CharVal In aFixed _
                                        Where p IsNot CharValDimension.IgnoreCharVal AndAlso p.IsSet = MyGlobals.SetType.None)
            lBindings.Add(New CCharIdValueId With {.CharId = lBind.CharId, .ValueId = lBind.ValueId})
        Next

        ' get all values from the variable list which has a corresponding value in the fixed region
        ' but the characteristic is not expanded by a set
        For Each lVar As KeyValuePair(Of String, IList(Of CharVal)) In aCharValList
            For Each lBind As CharVal In (From p As CharVal In lVar.Value _
                                              Where p.Flag = MyGlobals.FlagUseMatchesType.Use_Unknown_NoMatch)
                Dim lChar As String = lBind.CharId

                ' Only the first flagged value of a characteristic becomes its binding, keeping at
                ' most one binding per characteristic as BindDependents and GetSet require.
                If Not lBindings.Any(Function(p As CCharIdValueId) String.Compare(p.CharId, lChar, StringComparison.InvariantCulture) = 0) Then
                    lBindings.Add(New CCharIdValueId With {.CharId = lBind.CharId, .ValueId = lBind.ValueId})
                End If
            Next
        Next

        ' loop over all CharVals
        ' check whether the Flag is set to Use_Unknown_NoMatch or Aliased_Matches
        For Each lChar As CharVal In aCharValList.GetAllCharVals() _
             .Where(Function(p As CharVal) p.Flag = MyGlobals.FlagUseMatchesType.Use_Unknown_NoMatch OrElse p.Flag = MyGlobals.FlagUseMatchesType.Aliased_Matches)
            ' check whether a set has to expand
            If lChar.IsSet = MyGlobals.SetType.Dynamic Then
                ' expand set
                lChar.ClearSetItems()
                ' Items from the previous combination are cleared first. GetSet marks the CharVal
                ' Fixed when it expands, so IsSet is put back to Dynamic for the next combination
                ' to expand it again.
                Me.GetSet(lChar, aCharValList, lBindings, lStops)
                lChar.IsSet = MyGlobals.SetType.Dynamic
            End If

            ' check whether a set is aliased
            If lChar.HasSetItem AndAlso lChar.Flag = MyGlobals.FlagUseMatchesType.Aliased_Matches Then
                lChar.SetIgnoreForSet(MyGlobals.FlagUseMatchesType.Aliased_Matches)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Expands a pattern value into one set item per value_id in GAXL_CHAR_VAL_&lt;CharId&gt; that
    ''' matches with Like after NormalizeID, e.g. A* takes A1 and AB but not BA. The CharVal ends as
    ''' a Fixed set with an empty ValueId. The recordset is cached under the prefixed name in
    ''' m_LastId, while GetImplicitSet caches under the bare CharId, so the two never reuse each
    ''' other's recordset.
    ''' </summary>
    Private Sub GetPattern(ByVal aCharVal As CharVal, ByVal aRes As CharValList)
        If aCharVal Is Nothing Then
            Throw New ArgumentNullException("aCharVal", "Parameter aCharVal is nothing.")
        End If

        If aRes Is Nothing Then
            Throw New ArgumentNullException("aRes", "Parameter aRes is nothing.")
        End If

        ' initate loop, restrict value list to an ancestor
        If String.Compare("GAXL_CHAR_VAL_" + aCharVal.CharId, Me.m_LastId, StringComparison.InvariantCulture) <> 0 Then

            ' if not initiated, open recordset
            If Not Me.m_LastRS Is Nothing Then
                Me.m_LastRS.Close()
            End If
            Me.m_LastRS = Me.m_DB.OpenRecordset("GAXL_CHAR_VAL_" + aCharVal.CharId)
            Me.m_LastId = "GAXL_CHAR_VAL_" + aCharVal.CharId
        End If

        ' loop over all set values
        Me.m_LastRS.MoveFirst()
        ' MoveFirst above makes repeated calls on the cached recordset scan from the start.
        Do While Not Me.m_LastRS.EOF
            ' append the setid and setname 
            If MyGlobals.NormalizeID(MyGlobals.GetString(Me.m_LastRS.Fields("value_id"))) _
                    Like aCharVal.ValueId Then
                Dim lNew As CharVal = aRes.CreateCharVal(aCharVal.CharId _
                    , MyGlobals.NormalizeID(MyGlobals.GetString(Me.m_LastRS.Fields("value_id"))) _
                    , MyGlobals.SetType.None, aCharVal.IsNode, aCharVal.HierarchyId _
                    , aCharVal.ParentCharId, False)

                aCharVal.AddSetItem(lNew)
            End If

            Me.m_LastRS.MoveNext()
        Loop

        aCharVal.ValueId = String.Empty
        aCharVal.IsSet = MyGlobals.SetType.Fixed
    End Sub

    ''' <summary>
    ''' Looks up aValue as a set_id in the GAXL_EXPAND_&lt;CharId&gt; query and adds each member as
    ''' a set item of aCharVal, recursing into members flagged IsSet. Returns True when the set was
    ''' found (IsSet becomes Implicit); False when the characteristic has no implicit sets, the
    ''' value is not a set, the recordset is empty, or a parameter is unbound (IsSet becomes
    ''' ImplicitDynamic). The opened recordset stays cached in m_LastRS under the CharId.
    ''' </summary>
    Private Function GetImplicitSet(ByVal aCharVal As CharVal, ByVal aValue As String _
             , ByVal aRes As CharValList, ByVal aBindings As IEnumerable(Of CCharIdValueId), ByVal aStops As ISet(Of String)) As Boolean
        '----- pre condition ----------------------------------------------------
        If aCharVal Is Nothing Then
            Throw New ArgumentNullException("aCharVal", "Parameter aCharVal is nothing.")
        End If

        If aStops Is Nothing Then
            Throw New ArgumentNullException("aStops", "Parameter aStops is nothing.")
        End If

        If aBindings Is Nothing Then
            Throw New ArgumentNullException("aBindings", "Parameter aBindings is nothing.")
        End If

        If aRes Is Nothing Then
            Throw New ArgumentNullException("aRes", "Parameter aRes is nothing.")
        End If

        '----- check step -------------------------------------------------------
        ' check whether there is a relevant implicit set
        Dim lRes As Boolean
        Dim lDefinition As CAspectDefinition.CCharDefinitionAccess
        Dim lIsDynamic As Boolean

        lDefinition = Me.m_Parent.CAspectDefinition.GetAspectDefinition(aCharVal.CharId, True)

        If Not lDefinition.IsSet Then
            ' relevant implicit set doesn't exist
            lRes = False
        Else
            '----- get step -----------------------------------------------------------
            ' check whether buffer rs fits to required rs
            ' retrieve record set
            If String.Compare(Me.m_LastId, aCharVal.CharId, StringComparison.InvariantCulture) <> 0 Then

                ' Switching characteristic closes the cached recordset of the previous one.
                If Not Me.m_LastRS Is Nothing Then
                    Me.m_LastRS.Close()
                    Me.m_LastRS = Nothing
                    Me.m_LastId = String.Empty
                End If

                ' Parameters are bound from aCharVal.ValueId when the query is opened. Nested
                ' calls for the same characteristic reuse this recordset and search it with the
                ' member value, without binding again.
                Me.m_Query = MyGlobals.OpenQuery("GAXL_EXPAND_" + aCharVal.CharId, Me.m_DB)

                ' query parameter
                Me.BindDependents(aCharVal.CharId, aCharVal.ValueId, Me.m_Query, aBindings, lIsDynamic, aStops)

                ' check whether expand value is already expanded (case; new set gets expanded and wait on a dimension value)
                If lIsDynamic Then
                    ' A parameter without a binding means the set depends on a value not known
                    ' yet. The CharVal is marked ImplicitDynamic and no recordset is opened.
                    ' m_LastId is left empty, so the next call binds again.
                    aCharVal.IsSet = MyGlobals.SetType.ImplicitDynamic
                    lRes = False
                    Return lRes
                End If

                Me.m_LastRS = Me.m_Query.OpenRecordset()
                Me.m_LastId = aCharVal.CharId
            Else

                ' go to first row, check whether any record exist at all
                If Me.m_LastRS.RecordCount = 0 Then
                    ' An empty cached recordset cannot hold aValue; checking first also avoids
                    ' MoveFirst on no rows.
                    lRes = False
                    Return lRes
                End If
                Me.m_LastRS.MoveFirst()
            End If

            ' check whether ID exists in rs
            Me.m_LastRS.FindFirst("set_id = """ + EscapeCriteria(aValue) + """")

            If Me.m_LastRS.NoMatch Then
                lRes = False
            Else
                ' new CharVal with value id
                ' append CharVal
                Do While Not Me.m_LastRS.NoMatch
                    If CBool(Me.m_LastRS.Fields("IsSet").Value) Then
                        ' The nested call searches a clone, so this loop's current row stays put.
                        Dim lRS As Access.Dao.Recordset = Me.m_LastRS
                        Me.m_LastRS = lRS.Clone()
                        Me.GetImplicitSet(aCharVal, MyGlobals.GetString(lRS.Fields("value_id")), aRes _
                                          , aBindings, aStops)
                        Me.m_LastRS.Close()
                        Me.m_LastRS = lRS
                    Else
                        aCharVal.AddSetItem(aRes.CreateCharVal(aCharVal.CharId, MyGlobals.GetString(Me.m_LastRS.Fields("value_id")), MyGlobals.SetType.None, aCharVal.IsNode, aCharVal.HierarchyId _
                                        , aCharVal.ParentCharId, False))
                    End If

                    ' get next record
                    Me.m_LastRS.FindNext("set_id = """ + EscapeCriteria(aValue) + """")
                Loop

                aCharVal.IsSet = MyGlobals.SetType.Implicit
                lRes = True
            End If
        End If

        Return lRes
    End Function

    ''' <summary>
    ''' Fills the parameters of an expand query. The characteristic's own parameter
    ''' [P&lt;aCharId&gt;] gets aValueId, [PUSER] keeps what AddStdParameter set, and each other
    ''' [P&lt;id&gt;] takes the value of the binding with that CharId. A parameter without a binding
    ''' sets aDynamic and adds its characteristic to aStops. aDynamic is only ever set to True here,
    ''' so callers pass in False.
    ''' </summary>
    Private Sub BindDependents(ByVal aCharId As String, ByVal aValueId As String, ByVal aQuery As Access.Dao.QueryDef _
         , ByVal aBindings As IEnumerable(Of CCharIdValueId), ByRef aDynamic As Boolean, ByVal aStops As ISet(Of String))

        '----- pre condition ----------------------------------------------------
        If aQuery Is Nothing Then
            Throw New ArgumentNullException("aQuery", "Parameter aQuery is nothing")
        End If

        If aBindings Is Nothing Then
            Throw New ArgumentNullException("aBindings", "Parameter aBindings is nothing")
        End If

        If aStops Is Nothing Then
            Throw New ArgumentNullException("aStops", "Parameter aStops is nothing")
        End If

        '----- initialisation ---------------------------------------------------
        Dim lCharParamName As String = "[P" + aCharId + "]"

        '----- set parameter ----------------------------------------------------
        Me.m_Parent.AddStdParameter(aQuery)

        For Each lPara As Access.Dao.Parameter In aQuery.Parameters
            ' lCharParamName was built before the loop, so reassigning aCharId below does not change
            ' which parameter receives the expanded value.
            If String.Compare(lPara.Name, lCharParamName, StringComparison.InvariantCulture) = 0 Then
                lPara.Value = aValueId
            ElseIf String.Compare(lPara.Name, "[PUSER]", StringComparison.InvariantCulture) <> 0 Then
                ' check whether expand value itself is already expanded
                Dim lParaName As String = lPara.Name
                ' SingleOrDefault throws when two bindings share a CharId, so callers must keep at
                ' most one binding per characteristic.
                Dim lBind As CCharIdValueId = aBindings.SingleOrDefault(Function(p As CCharIdValueId) String.Compare("[P" + p.CharId + "]", lParaName, StringComparison.InvariantCulture) = 0)

                If Not lBind Is Nothing Then
                    lPara.Value = lBind.ValueId
                Else
                    ' Strips the leading [P and the trailing ], e.g. [PREGION] gives REGION.
                    aCharId = lParaName.Substring(2, lParaName.Length - 3)

                    ' A characteristic already in aStops ends the loop; the set is dynamic all the same.
                    If aStops.Contains(aCharId) Then
                        aDynamic = True
                        Exit For
                    End If

                    aStops.Add(aCharId)
                    aDynamic = True
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Expands a dynamic set through the GAXL_SET_VAL_&lt;CharId&gt; query. Parameters are bound as
    ''' in BindDependents; an unbound parameter leaves the CharVal Dynamic, records the stop and
    ''' skips reading. Otherwise each value_id becomes members, through GetImplicitSet when it is
    ''' itself an implicit set or else as a plain CharVal, and an empty result gets IgnoreCharVal as
    ''' its only member. The query and the recordset are closed in Finally.
    ''' </summary>
    Private Sub GetSet(ByVal aCharVal As CharVal, ByVal aRes As CharValList, ByVal aBindings As IList(Of CCharIdValueId) _
         , ByVal aStops As ISet(Of String))

        '----- pre condition ----------------------------------------------------
        If aCharVal Is Nothing Then
            Throw New ArgumentNullException("aCharVal", "Parameter aCharVal is nothing.")
        End If

        If aRes Is Nothing Then
            Throw New ArgumentNullException("aRes", "Parameter aRes is nothing.")
        End If

        If aBindings Is Nothing Then
            Throw New ArgumentNullException("aBindings", "Parameter aBindings is nothing.")
        End If

        If aStops Is Nothing Then
            Throw New ArgumentNullException("aStops", "Parameter aStops is nothing.")
        End If

        '----- initialisation ---------------------------------------------------
        Dim lRs As Access.Dao.Recordset = Nothing
        Dim lQuery As Access.Dao.QueryDef = Nothing
        Dim lCharacteristic As String

        '----- buisness ---------------------------------------------------------
        Try
            ' When OpenQuery gives Nothing, the CharVal is left as it is.
            lQuery = MyGlobals.OpenQuery("GAXL_SET_VAL_" + aCharVal.CharId, Me.m_DB)

            ' query available
            If Not lQuery Is Nothing Then
                aCharVal.IsSet = MyGlobals.SetType.Fixed

                ' set USER 
                Me.m_Parent.AddStdParameter(lQuery)

                For Each lPara As Access.Dao.Parameter In lQuery.Parameters
                    Dim lCharParamName As String = "[P" + aCharVal.CharId + "]"
                    Dim lParaName As String = lPara.Name

                    If String.Compare(lPara.Name, lCharParamName, StringComparison.InvariantCulture) = 0 Then
                        lPara.Value = aCharVal.ValueId

                    ElseIf String.Compare(lPara.Name, "[PUSER]", StringComparison.InvariantCulture) <> 0 Then
                        ' check whether expand value itself is already expanded
                        Dim lBind As CCharIdValueId = aBindings.SingleOrDefault(Function(p As CCharIdValueId)
                                                                                    ' The lambda reuses lCharParamName as scratch; the
                                                                                    ' own-parameter comparison above has already run,
                                                                                    ' and the variable is initialised again at the top
                                                                                    ' of each iteration.
                                                                                    lCharParamName = "[P" + p.CharId + "]"
                                                                                    Return String.Compare(lCharParamName, lParaName, StringComparison.InvariantCulture) = 0
                                                                                End Function)

                        If Not lBind Is Nothing Then
                            lPara.Value = lBind.ValueId
                        Else
                            lCharacteristic = lParaName.Substring(2, lParaName.Length - 3)

                            If aStops.Contains(lCharacteristic) Then
                                ' The set is dynamic all the same. Leaving here still runs the
                                ' Finally block, which closes the query.
                                aCharVal.IsSet = MyGlobals.SetType.Dynamic
                                Exit Sub
                            End If

                            aStops.Add(lCharacteristic)
                            aCharVal.IsSet = MyGlobals.SetType.Dynamic
                        End If
                    End If
                Next

                ' check whether call of this method results into an expansion of a further set
                If aCharVal.IsSet <> MyGlobals.SetType.Dynamic Then
                    ' open record set
                    lRs = lQuery.OpenRecordset(Access.Dao.RecordsetTypeEnum.dbOpenDynaset)

                    ' GetImplicitSet may replace the cached m_LastRS, but this loop reads its own
                    ' lRs.
                    Do While Not lRs.EOF
                        ' check whether value is an implicit set
                        If Not Me.GetImplicitSet(aCharVal, MyGlobals.GetString(lRs.Fields("value_id")), aRes _
                                                 , aBindings, aStops) Then
                            aCharVal.AddSetItem(aRes.CreateCharVal(aCharVal.CharId, MyGlobals.GetString(lRs.Fields("value_id")), MyGlobals.SetType.None, aCharVal.IsNode, aCharVal.HierarchyId _
                                        , aCharVal.ParentCharId, False))
                        End If

                        ' next record
                        lRs.MoveNext()
                    Loop

                    If Not aCharVal.HasSetItem Then
                        aCharVal.AddSetItem(CharValDimension.IgnoreCharVal)
                    End If
                End If
            End If

        Finally
            If Not lRs Is Nothing Then
                lRs.Close()
            End If

            If Not lQuery Is Nothing Then
                lQuery.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds hierarchy child totals to node lines along one axis, for characteristics whose
    ''' definition has HierRollup. aXdir True means aDim is the X axis, matched against Col, with
    ''' sums kept per Row; aLength is the number of lines on the other axis. Sums are added only to
    ''' node cells present in m_Data, so a node position without a cell of its own receives nothing.
    ''' </summary>
    Private Sub RollupHierarchy(ByVal aDim As CharValDimension, ByVal aXdir As Boolean, ByVal aLength As Integer)
        If aDim Is Nothing Then
            Throw New ArgumentNullException("aDim", "Parameter aDim is nothing.")
        End If

        If aLength < 0 Then
            Throw New ArgumentException("Parameter aLength is less than 0.", "aLength")
        End If

        ' initilaize
        Dim lX, lY, lZ As Integer
        ' The upper bound aLength gives aLength + 1 slots, enough for every line index of the
        ' other axis.
        Dim lSum(aLength) As Double

        ' handle all rolled values
        For lX = 0 To aDim.Count - 1
            ' check whether the characteristic summarized or not (X-NAMFI)
            If Me.m_Parent.CAspectDefinition.HierRollup(aDim.GetBaseCharVal(lX).CharId) Then

                ' loop backwards the values of aDim
                For lY = aDim(lX).Count - 1 To 0 Step -1
                    ' if Node then rollup
                    If aDim(lX)(lY).IsNode Then
                        ' Cleared per node, so each node receives only its own children's sums.
                        Array.Clear(lSum, 0, lSum.Length)

                        ' get all non node values
                        For lZ = aDim(lX).Count - 1 To 0 Step -1
                            ' A child shares the node's HierarchyId and has the node's ValueId as
                            ' ParentCharId. The backward scan stops at the first child that is
                            ' itself a node. Example: lines N, L1, M, L2 with M a child node of N
                            ' and L1, L2 leaves: the scan adds L2, then stops at M, so L1 is not
                            ' added.
                            If String.Compare(aDim(lX)(lZ).HierarchyId, aDim(lX)(lY).HierarchyId, StringComparison.InvariantCulture) = 0 _
                                AndAlso String.Compare(aDim(lX)(lZ).ParentCharId, aDim(lX)(lY).ValueId, StringComparison.InvariantCulture) = 0 Then
                                If aDim(lX)(lZ).IsNode Then
                                    Exit For
                                Else
                                    ' sum
                                    For Each lData As DataCell In Me.m_Data
                                        If aXdir Then
                                            If lData.Col = lZ Then
                                                lSum(lData.Row) += lData.Value
                                            End If
                                        Else
                                            If lData.Row = lZ Then
                                                lSum(lData.Col) += lData.Value
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Next

                        ' assign sum to node
                        For Each lData As DataCell In Me.m_Data
                            If aXdir Then
                                If lData.Col = lY Then
                                    lData.Value += lSum(lData.Row)
                                End If
                            Else
                                If lData.Row = lY Then
                                    lData.Value += lSum(lData.Col)
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        Next
    End Sub

    ' return the collected result of the GetData call
    ' CGetDataResult holds the ActionResult and all the collected data
    Public ReadOnly Property Result() As CGetDataResult
        Get
            ' Builds a new result on every read, from the current cells.
            Dim lRes As New CGetDataResult()

            ' Before any Load, or when ProcessVector failed early, m_Data is Nothing and no cells
            ' are returned.
            If Not Me.m_Data Is Nothing Then
                For Each lCell As DataCell In Me.m_Data
                    If Not lCell Is Nothing Then
                        ' CLng rounds to the nearest integer with ties to even, e.g. 1234.5
                        ' becomes 1234, and throws OverflowException outside the Long range. Slots
                        ' still Nothing are skipped.
                        lRes.Data.Add(New CDataInstance With {.Row = lCell.Row _
                                                              , .Column = lCell.Col _
                                                              , .Value = CLng(lCell.Value) _
                                                              , .DecimalPlaces = lCell.Decimals _
                                                              , .Unit = If(Me.m_ReturnUnits, lCell.Unit, String.Empty)})
                    End If
                Next
            End If

            lRes.Messages.Clear()
            lRes.Exception = Me.m_Exception
            Return lRes
        End Get
    End Property
End Class
