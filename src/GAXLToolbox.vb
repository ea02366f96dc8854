Option Explicit On
Option Strict On
Option Infer Off

Imports SAPConsBase

''' -----------------------------------------------------------------------------
''' Project	 : SAPConsAccess
''' Class	 : CharValDimension
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' This class represents a vector of characteristic values. It consists of a list of vectors of values.
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Friend Class CharValDimension
    Inherits List(Of CharVector)

#Region " Private members "

    ''' <summary>
    ''' ignore CharVal
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ReadOnly m_IgnoreVal As CharVal
    ''' <summary>
    ''' empty CharVal
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ReadOnly m_EmptyVal As CharVal

#End Region

#Region " Public properties "

    ''' <summary>
    ''' ignore CharVal
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property IgnoreCharVal() As CharVal
        Get
            Return m_IgnoreVal
        End Get
    End Property

    ''' <summary>
    ''' empty CharVal
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property EmptyCharVal() As CharVal
        Get
            Return m_EmptyVal
        End Get
    End Property

#End Region

#Region " Private methods "

    ''' <summary>
    ''' static constructor
    ''' </summary>
    ''' <remarks></remarks>
    Shared Sub New()
        ' These values are shared by every grid and recognized by reference, so a new CharVal with
        ' the same text is not a sentinel. The ignore value carries Ignore_Invalid itself, which
        ' is why TranslateGaps tests it by reference before looking at flags.
        m_IgnoreVal = New CharVal("IgnoreVal")
        m_EmptyVal = New CharVal("EmptyVal")
        m_IgnoreVal.Flag = FlagUseMatchesType.Ignore_Invalid
        m_IgnoreVal.Layer = -1
        m_EmptyVal.Layer = -2
    End Sub

#End Region

#Region " Public methods "

    ''' <summary>
    ''' creates vectors of empty values
    ''' </summary>
    ''' <param name="aCharlist">List of chars</param>
    ''' <param name="aRowSize"></param>
    ''' <remarks></remarks>
    Public Sub SetDimensions(ByVal aCharlist As IEnumerable(Of String), ByVal aRowSize As Integer)

        Dim sCharId As String
        ' Builds one vector per characteristic, each with aRowSize empty cells. All vectors share
        ' that length, which TranslateGaps and HandleIgnore rely on when they take it from the
        ' first vector. Repeated IDs in aCharlist make every later lookup by ID throw
        ' InvalidOperationException from SingleOrDefault.
        Me.Clear()

        For Each sCharId In aCharlist
            Dim aCharVector As New CharVector(sCharId, aRowSize)
            Me.Add(aCharVector)
        Next sCharId

    End Sub

    ''' <summary>
    ''' set CharVal for a characteristic at given index (= column) in the vector of values
    ''' </summary>
    ''' <param name="aCharVal">CharVal</param>
    ''' <param name="aIndex">index in the vector</param>
    ''' <remarks></remarks>
    Public Sub SetCharVal(ByVal aCharVal As CharVal, ByVal aIndex As Integer)

        Dim aRow As CharVector = Me.SingleOrDefault(Function(p) String.Compare(p.CharId, aCharVal.CharId, StringComparison.InvariantCulture) = 0)

        If aRow Is Nothing Then
            Throw New ApplicationException("Unknown CharId '" & aCharVal.CharId & "'.")
        ElseIf Not aRow Is Nothing AndAlso Not (aRow(aIndex) Is Nothing) Then
            Throw New ApplicationException("Cannot insert compound char more than once.")
        End If

        aRow(aIndex) = aCharVal

        ' The first value inserted into a row, at whatever index, becomes its base value.
        If aRow.BaseCharVal Is Nothing Then
            aRow.BaseCharVal = aCharVal
        End If
    End Sub

    ''' <summary>
    ''' get empty CharVal for specified index and characteristic
    ''' </summary>
    ''' <param name="aCharId">ID of the characteristic</param>
    ''' <param name="aIndex">index</param>
    ''' <remarks></remarks>
    Public Function GetCharVal(ByVal aCharId As String, ByVal aIndex As Integer) As CharVal
        Dim aRow As CharVector = Me.SingleOrDefault(Function(p) String.Compare(p.CharId, aCharId, StringComparison.InvariantCulture) = 0)

        If aRow Is Nothing Then
            Throw New ApplicationException("Unknown CharId '" & aCharId & "'.")
        End If

        Return aRow(aIndex)
    End Function

    ''' <summary>
    ''' set empty CharVal on given line
    ''' </summary>
    ''' <param name="aCharId">ID of the characteristic</param>
    ''' <param name="aIndex">index</param>
    ''' <remarks></remarks>
    Public Sub SetEmptyCharVal(ByVal aCharId As String, ByVal aIndex As Integer)
        Dim aRow As CharVector = Me.SingleOrDefault(Function(p) String.Compare(p.CharId, aCharId, StringComparison.InvariantCulture) = 0)

        If aRow Is Nothing Then
            Throw New ApplicationException("Unknown CharId '" & aCharId & "'.")
        End If
        ' Overwrites any existing cell, unlike SetCharVal.
        aRow(aIndex) = EmptyCharVal
    End Sub

    ''' <summary>
    ''' set ignore CharVal on given line
    ''' </summary>
    ''' <param name="aCharId">ID of the characteristic</param>
    ''' <param name="aIndex">index</param>
    ''' <remarks></remarks>
    Public Sub SetIgnoreCharVal(ByVal aCharId As String, ByVal aIndex As Integer)
        Dim aRow As CharVector = Me.SingleOrDefault(Function(p) String.Compare(p.CharId, aCharId, StringComparison.InvariantCulture) = 0)

        If aRow Is Nothing Then
            Throw New ApplicationException("Unknown CharId '" & aCharId & "'.")
        End If
        aRow(aIndex) = IgnoreCharVal
    End Sub

    ''' <summary>
    ''' set ignore CharVal on given column
    ''' </summary>
    ''' <param name="aIndex">column</param>
    ''' <remarks></remarks>
    Public Sub SetIgnoreLine(ByVal aIndex As Integer)

        Dim aRow As CharVector

        For Each aRow In Me
            aRow(aIndex) = IgnoreCharVal
        Next

    End Sub

    ''' <summary>
    ''' set empty CharVal on given column
    ''' </summary>
    ''' <param name="aIndex"></param>
    ''' <remarks></remarks>
    Public Sub SetEmptyLine(ByVal aIndex As Integer)

        Dim aRow As CharVector

        For Each aRow In Me
            aRow(aIndex) = EmptyCharVal
        Next

    End Sub

    ''' <summary>
    ''' set empty CharVal on given column for entries with ignore CharVal
    ''' </summary>
    ''' <param name="aIndex"></param>
    ''' <remarks></remarks>
    Public Sub SetEmptyForIgnoreLine(ByVal aIndex As Integer)

        Dim aRow As CharVector

        For Each aRow In Me
            If aRow(aIndex) Is IgnoreCharVal Then
                aRow(aIndex) = EmptyCharVal
            End If
        Next

    End Sub

    ''' <summary>
    ''' fill empty entries with the empty CharVal
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetEmptyCharVals()

        Dim aRow As CharVector
        Dim iC As Integer

        For Each aRow In Me
            ' Must run before IgnoreEmptySet, TranslateGaps and HandleIgnore, which read a
            ' property of every cell and would throw NullReferenceException on an unfilled one.
            If aRow.BaseCharVal Is Nothing Then
                aRow.BaseCharVal = m_EmptyVal
            End If

            For iC = 0 To aRow.Count - 1
                If aRow(iC) Is Nothing Then
                    aRow(iC) = EmptyCharVal
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' fill empty CharVals for empty sets with IgnoreCharVals
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub IgnoreEmptySet()

        Dim aVector As CharVector
        Dim iC As Integer

        For Each aVector In Me
            For iC = 0 To aVector.Count - 1
                ' Non-dynamic sets without items are turned into the ignore value, while empty
                ' dynamic sets stay.
                If Not aVector(iC).IsSet = SetType.None AndAlso
                    Not aVector(iC).IsSet = SetType.Dynamic AndAlso
                    Not aVector(iC).HasSetItem Then
                    aVector(iC) = CharValDimension.IgnoreCharVal
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' get the base CharVal of the value line specified by index
    ''' </summary>
    ''' <param name="aIndex"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetBaseCharVal(ByVal aIndex As Integer) As CharVal
        ' Here the index selects a characteristic's vector, not a column as in the other methods.
        Return Me(aIndex).BaseCharVal
    End Function

    ''' <summary>
    ''' translate gaps in the vectors
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TranslateGaps()

        If Me.Count = 0 Then
            Return
        End If

        Dim i As Integer
        Dim j As Integer
        Dim bEmptyAndIgnoreInOneLine As Boolean
        Dim bIgnoreInLine As Boolean

        ' Each column is checked on its own. One cell flagged Ignore_Invalid turns the whole
        ' column into ignore values; otherwise ignore values next to real values become empty. For
        ' example, [Ignore, A, Ignore] gives [Empty, A, Empty], [A, invalid, B] gives all Ignore,
        ' and [Ignore, Ignore] stays as it is.
        For j = 0 To Me(0).Count - 1
            bEmptyAndIgnoreInOneLine = False
            bIgnoreInLine = False
            For i = 0 To Me.Count - 1
                If Me(i)(j) Is IgnoreCharVal Then
                    bIgnoreInLine = True
                ElseIf Me(i)(j).Flag = FlagUseMatchesType.Ignore_Invalid Then
                    ' only 1 invalid = complete line is invalid
                    SetIgnoreLine(j)
                    bIgnoreInLine = True
                    ' Cleared so that the column just set to ignore is not turned back into empty
                    ' values.
                    bEmptyAndIgnoreInOneLine = False
                    Exit For
                Else
                    bEmptyAndIgnoreInOneLine = True
                End If
            Next i

            If bIgnoreInLine Then
                If bEmptyAndIgnoreInOneLine Then
                    SetEmptyForIgnoreLine(j)
                End If
            End If
        Next j

    End Sub

    ''' <summary>
    ''' Checks, if there are holes in the line - the problem comes from ignored dependent values - and fills them with IgnoreCharVals
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub HandleIgnore()

        If Me.Count = 0 Then
            Return
        End If

        Dim i As Integer
        Dim j As Integer
        Dim bHole As Boolean
        Dim bIgnoreInLine As Boolean

        ' A column with both Ok and non-Ok cells gets every cell set to Ok, so [Ok, x, Ok] becomes
        ' all Ok. A column without any Ok cell is left alone. Sentinel cells are shared, so
        ' setting their FlagChar affects every grid.
        For j = 0 To Me(0).Count - 1
            bHole = False
            bIgnoreInLine = False
            For i = 0 To Me.Count - 1
                If Not Me(i)(j).FlagChar = FlagCharType.Ok Then
                    bIgnoreInLine = True
                Else
                    bHole = True
                End If
            Next i

            If bHole Then
                If bIgnoreInLine Then
                    For i = 0 To Me.Count - 1
                        Me(i)(j).FlagChar = FlagCharType.Ok
                    Next i
                End If
            End If
        Next j

    End Sub

#End Region

End Class

''' -----------------------------------------------------------------------------
''' Project	 : SAPConsAccess
''' Class	 : CharVector
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' This class represents a vector of characteristic values
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Friend Class CharVector
    Inherits List(Of CharVal)

#Region " Private members "

    ''' <summary>
    ''' ID of the characteristic
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly m_CharId As String

    ''' <summary>
    ''' base CharVal for the row
    ''' </summary>
    ''' <remarks></remarks>
    Private m_BaseCharVal As CharVal

#End Region

#Region " Public properties "

    ''' <summary>
    ''' ID of the characteristic
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property CharId() As String
        Get
            Return m_CharId
        End Get
    End Property

    ''' <summary>
    ''' base CharVal for the row
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property BaseCharVal() As CharVal
        Get
            Return m_BaseCharVal
        End Get
        Set(ByVal value As CharVal)
            m_BaseCharVal = value
        End Set
    End Property

#End Region

#Region " Constructor "

    Public Sub New(ByVal aCharId As String, ByVal aSize As Integer)

        MyBase.New(aSize)

        m_CharId = aCharId

        Dim i As Integer

        ' Capacity alone creates no slots; the Nothing entries make every index up to aSize minus
        ' one assignable. A negative aSize makes the base constructor throw.
        For i = 0 To aSize - 1
            Me.Add(Nothing)
        Next

    End Sub

#End Region

End Class
