Imports System.Linq

''' <summary>
''' One row of the grid: a single characteristic with one slot per column.
''' </summary>
Friend Class CharVector
  Inherits List(Of CharVal)


#Region "Constructor"
  Public Sub New(ByVal aCharId As String, ByVal aSize As Integer)
    MyBase.New(aSize)
    m_CharId = aCharId
    ' Filling the slots makes Item(i) valid for 0 to aSize - 1; a capacity alone would leave Count
    ' at 0 and indexing would throw.
    For i As Integer = 0 To aSize - 1 Step 1
      MyBase.Add(Nothing) 'add empty stubs
    Next
  End Sub

#End Region 'Constructor


#Region "Public Properties"
  Public ReadOnly Property CharId() As String
    Get
      Return m_CharId
    End Get
  End Property


  Public Property BaseCharVal() As CharVal
    Get
      Return m_BaseCharVal
    End Get
    Set(ByVal value As CharVal)
      m_BaseCharVal = value
    End Set
  End Property

#End Region 'Public Properties


#Region "Member"
  Private ReadOnly m_CharId As String
  Private m_BaseCharVal As CharVal
#End Region 'Member
End Class

''' <summary>
''' Grid with one CharVector per characteristic, all of the same length; aIndex selects the column.
''' </summary>
Friend Class CharValDimension
  Inherits List(Of CharVector)


#Region "Public Methods"
  Public Sub SetDimensions(ByVal aCharlist As IEnumerable(Of String), ByVal aRowSize As Integer)
    Clear()
    For Each CharId As String In aCharlist
      MyBase.Add(New CharVector(CharId, aRowSize)) 'its new each time (=row)
    Next
  End Sub

  Public Sub SetCharVal(ByVal aCharVal As CharVal, ByVal aIndex As Integer)
    ' SingleOrDefault throws if SetDimensions was given the same id twice.
    Dim ln As CharVector = (From ln1 As CharVector In Me Where String.Compare(ln1.CharId, aCharVal.CharId, StringComparison.InvariantCulture) = 0).SingleOrDefault()

    If ln Is Nothing Then
      Throw New ApplicationException("Unknown CharId '" & aCharVal.CharId & "'.")
    End If
    ' A slot can be filled once through SetCharVal, and slots already holding the Empty or Ignore
    ' value also count as filled.
    If ln.Item(aIndex) IsNot Nothing Then
      Throw New ApplicationException("Cannot insert compound char more than once.")
    End If

    ln.Item(aIndex) = aCharVal
    'set the baseCharVal on the first value
    If ln.BaseCharVal Is Nothing Then
      ln.BaseCharVal = aCharVal
    End If
  End Sub

  Public Function GetCharVal(ByVal aCharId As String, ByVal aIndex As Integer) As CharVal
    'take the value which currently resides there, could be an error, but's up to the user.
    Dim ln As CharVector = (From ln1 As CharVector In Me Where String.Compare(ln1.CharId, aCharId, StringComparison.InvariantCulture) = 0).SingleOrDefault()

    If ln Is Nothing Then
      Throw New ApplicationException("Unknown CharId '" & aCharId & "'.")
    End If

    Return ln.Item(aIndex)
  End Function

  Public Sub SetEmptyCharVal(ByVal aCharId As String, ByVal aIndex As Integer)
    'take the value which currently resides there, could be an error, but's up to the user.
    Dim ln As CharVector = (From ln1 As CharVector In Me Where String.Compare(ln1.CharId, aCharId, StringComparison.InvariantCulture) = 0).SingleOrDefault()

    If ln Is Nothing Then
      Throw New ApplicationException("Unknown CharId '" & aCharId & "'.")
    End If
    ln.Item(aIndex) = EmptyCharVal
  End Sub

  Public Sub SetIgnoreCharVal(ByVal aCharId As String, ByVal aIndex As Integer)
    'take the value which currently reside there, could be an error, but's up to the user.
    Dim ln As CharVector = (From ln1 As CharVector In Me Where String.Compare(ln1.CharId, aCharId, StringComparison.InvariantCulture) = 0).SingleOrDefault()

    If ln Is Nothing Then
      Throw New ApplicationException("Unknown CharId '" & aCharId & "'.")
    End If
    ln.Item(aIndex) = IgnoreCharVal
  End Sub

  Public Sub SetIgnoreLine(ByVal aIndex As Integer)
    For Each ln As CharVector In Me
      ln.Item(aIndex) = IgnoreCharVal 'replace it all, even what is there.
    Next
  End Sub

  Public Sub SetEmptyLine(ByVal aIndex As Integer)
    For Each ln As CharVector In Me
      ln.Item(aIndex) = EmptyCharVal 'replace it all, even what is there.
    Next
  End Sub

  Public Sub SetEmptyForIgnoreLine(ByVal aIndex As Integer)
    For Each ln As CharVector In Me
      ' Is compares references, so only the shared Ignore value is replaced, not other values that
      ' carry the Ignore_Invalid flag.
      If ln.Item(aIndex) Is IgnoreCharVal Then
        ln.Item(aIndex) = EmptyCharVal
      End If
    Next
  End Sub

  ''' <summary>
  ''' Afterwards no slot is Nothing, which IgnoreEmptySet, TranslateGaps and HandleIgnore need
  ''' because they read every slot.
  ''' </summary>
  Public Sub SetEmptyCharVals()
    For Each ln As CharVector In Me
      'set all not yet processed values (sets which are not yet set) to Empty values
      If ln.BaseCharVal Is Nothing Then
        ln.BaseCharVal = m_EmptyVal
      End If
      For i As Integer = 0 To ln.Count - 1
        If ln.Item(i) Is Nothing Then
          ln.Item(i) = EmptyCharVal
        End If
      Next
    Next
  End Sub

  Public Sub IgnoreEmptySet()
    For Each ln As CharVector In Me
      For i As Integer = 0 To ln.Count - 1
        ' Sets other than NotaSet and Dynamic that have no set item become Ignore; empty Dynamic
        ' sets are kept.
        If ln.Item(i).IsSet <> MyGlobals.SetType.NotaSet AndAlso ln.Item(i).IsSet <> MyGlobals.SetType.Dynamic AndAlso Not (ln.Item(i).HasSetItem) Then
          ln.Item(i) = IgnoreCharVal 'set it to ignore
        End If
      Next
    Next
  End Sub

  Public Function GetBaseCharVal(ByVal aIndex As Integer) As CharVal
    Return MyBase.Item(aIndex).BaseCharVal
  End Function

  ''' <summary>
  ''' Per column: any value flagged Ignore_Invalid turns the whole column to Ignore; otherwise
  ''' Ignore cells next to real values become Empty, e.g. [Ignore, A, B] becomes [Empty, A, B] and
  ''' [Ignore, Ignore] stays as it is.
  ''' </summary>
  Public Sub TranslateGaps()
    Dim lHasGap As Boolean
    Dim lOK As Boolean

    If Me.Count = 0 Then
      Return
    End If

    ' The column count comes from the first row; SetDimensions gives every row the same size.
    For lColIndex As Integer = 0 To MyBase.Item(0).Count - 1
      lOK = False
      lHasGap = False
      For lLnIndex As Integer = 0 To MyBase.Count - 1
        If MyBase.Item(lLnIndex).Item(lColIndex) Is IgnoreCharVal Then
          'already set to ignore
          lHasGap = True
        Else
          ' The shared Ignore value also carries this flag but is caught by the reference test
          ' above, so only real values reach this branch.
          If MyBase.Item(lLnIndex).Item(lColIndex).Flag = MyGlobals.FlagUseMatchesType.Ignore_Invalid Then
            'if it was already set to ignore, replace everything by Ignore
            Me.SetIgnoreLine(lColIndex)
            lHasGap = True
            lOK = False
            Exit For
          Else
            lOK = True
          End If
        End If
      Next
      If lHasGap = True AndAlso lOK = True Then
        'if there was an ignore and the line is OK found, delete all Ignores and fill everything else with Empty
        Me.SetEmptyForIgnoreLine(lColIndex)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Per column: when at least one value is Ok and at least one is not, every value in that column
  ''' is reset to Ok; columns that are all Ok or all non-Ok stay unchanged.
  ''' </summary>
  Public Sub HandleIgnore()
    Dim lOK As Boolean
    Dim lGap As Boolean

    If Me.Count = 0 Then
      Return
    End If

    For lColIndex As Integer = 0 To MyBase.Item(0).Count - 1
      lOK = False
      lGap = False
      For lLnIndex As Integer = 0 To MyBase.Count - 1
        If MyBase.Item(lLnIndex).Item(lColIndex).FlagChar <> MyGlobals.FlagCharType.Ok Then
          lGap = True
        Else
          'this is no gap now
          lOK = True
        End If
      Next
      If lOK = True AndAlso lGap = True Then
        'if there was one Ok and the others had gaps, reset the gaps
        For lLnIndex As Integer = 0 To MyBase.Count - 1
          MyBase.Item(lLnIndex).Item(lColIndex).FlagChar = MyGlobals.FlagCharType.Ok
        Next
      End If
    Next
  End Sub

#End Region 'Public Methods

#Region "Public Properties"
  Public Shared ReadOnly Property IgnoreCharVal() As CharVal
    Get
      Return m_IgnoreVal
    End Get
  End Property

  Public Shared ReadOnly Property EmptyCharVal() As CharVal
    Get
      Return m_EmptyVal
    End Get
  End Property

#End Region 'Public Properties


#Region "Member"
  ''' <summary>
  ''' Shared marker values, recognised by reference; Layers -1 and -2 tell them apart from loaded
  ''' values.
  ''' </summary>
  Private Shared ReadOnly m_IgnoreVal As New CharVal("IgnoreVal")
  Private Shared ReadOnly m_EmptyVal As New CharVal("EmptyVal")

  Shared Sub New()
    m_IgnoreVal.Flag = MyGlobals.FlagUseMatchesType.Ignore_Invalid
    m_IgnoreVal.Layer = -1
    m_EmptyVal.Layer = -2
  End Sub
#End Region 'Member
End Class
