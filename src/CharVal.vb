' Holds one characteristic value and its match state, which lives in Flag. An optional list of set
' items lets a value stand for a set or an alias of other values. Matches sets Flag by comparing a
' string with ValueId or with the direct set items. SetIgnore pushes a flag down through every
' descendant. TranslateCharId replaces CharId with the name GAXL.FieldTranslate returns.
Option Strict On

Imports SAPConsBase

Friend Class CharVal
  ''' <summary>
  ''' Shared by every instance and returned by SetItems when no list exists yet, so callers get an
  ''' empty sequence instead of Nothing.
  ''' </summary>
  Private Shared ReadOnly m_EmptySetItems As New List(Of CharVal)

  Public CharIdAccess As String
  Public ValueId As String
  Public IsSet As MyGlobals.SetType
  Public IsNode As Boolean 'determine if CharValue is node instead of regular InfoObject
  Public HierarchyId As String
  Public ParentCharId As String
  Public Flag As FlagUseMatchesType
  Public FlagChar As FlagCharType
  Public Layer As Integer
  Public IsAliasExpansion As Boolean

  Public Sub New(aCharId As String)
    If String.IsNullOrEmpty(aCharId) Then Throw New ArgumentException("Parameter aCharId is empty string or nothing.", "aCharId")

    m_CharId = aCharId
  End Sub

  Private m_CharId As String
  Public ReadOnly Property CharId As String
    Get
      Return m_CharId
    End Get
  End Property

  ''' <summary>
  ''' CharId and ParentCharId take no part in equality. Two values of different characteristics with
  ''' the same ValueId, set kind, hierarchy, node and alias flags compare equal.
  ''' </summary>
  Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
    If ReferenceEquals(obj, Me) Then Return True

    Dim lCharVal As CharVal = TryCast(obj, CharVal)
    If lCharVal Is Nothing Then Return False

    Return (String.Compare(lCharVal.ValueId, ValueId, StringComparison.InvariantCulture) = 0 AndAlso
            lCharVal.IsSet = IsSet AndAlso
            String.Compare(lCharVal.HierarchyId, HierarchyId, StringComparison.InvariantCulture) = 0 AndAlso
            lCharVal.IsNode = IsNode AndAlso
            lCharVal.IsAliasExpansion = IsAliasExpansion)
  End Function

  Public ReadOnly Property HasSetItem() As Boolean
    Get
      Return m_SetItems IsNot Nothing AndAlso m_SetItems.Count > 0
    End Get
  End Property

  Private m_SetItems As IList(Of CharVal)

  Public Sub AddSetItem(aValue As CharVal)
    If aValue Is Nothing Then Throw New ArgumentNullException("aValue", "Parameter aValue is nothing.")

    If m_SetItems Is Nothing Then m_SetItems = New List(Of CharVal)
    m_SetItems.Add(aValue)
  End Sub

  ''' <summary>
  ''' List.Remove uses the Equals override, so this removes the first item that is equal by those
  ''' fields, which need not be the same instance.
  ''' </summary>
  Public Function RemoveSetItem(aValue As CharVal) As Boolean
    If aValue Is Nothing Then Throw New ArgumentNullException("aValue", "Parameter aValue is nothing.")

    Dim result = False
    If m_SetItems IsNot Nothing Then
      result = m_SetItems.Remove(aValue)
    End If

    Return result
  End Function

  Public Sub ClearSetItems()
    If m_SetItems IsNot Nothing Then m_SetItems.Clear()
  End Sub

  Public ReadOnly Property SetItems() As IEnumerable(Of CharVal)
    Get
      If m_SetItems Is Nothing Then
        Return m_EmptySetItems
      Else
        Return m_SetItems
      End If
    End Get
  End Property

  ''' <summary>
  ''' Alias values read their first set item, so they expect at least one. Elsewhere only direct
  ''' children are checked, and only children still at Use_Unknown_NoMatch are re-compared; any
  ''' child already Dominant or Aliased_Matches also raises this value to Aliased_Matches.
  ''' </summary>
  Public Sub Matches(aStr As String)
    Dim lFixed As CharVal
    If IsSet = SetType.Alias Then
      lFixed = m_SetItems.ElementAt(0)
      If lFixed.Flag = FlagUseMatchesType.Use_Unknown_NoMatch Then lFixed.Matches(aStr)
      Flag = lFixed.Flag
    ElseIf IsSet >= SetType.None AndAlso String.Compare(ValueId, aStr, StringComparison.InvariantCulture) = 0 Then
      Flag = FlagUseMatchesType.Dominant
    Else
      Flag = FlagUseMatchesType.Use_Unknown_NoMatch
      If HasSetItem Then
        For Each lChild As CharVal In SetItems
          Dim lChildFlag As FlagUseMatchesType = lChild.Flag
          If lChildFlag = FlagUseMatchesType.Use_Unknown_NoMatch Then
            If String.Compare(lChild.ValueId, aStr, StringComparison.InvariantCulture) = 0 Then
              lChild.Flag = FlagUseMatchesType.Dominant
              ' Only the local copy changes, so the check below lifts the parent to
              ' Aliased_Matches while the child itself stays Dominant.
              lChildFlag = FlagUseMatchesType.Aliased_Matches
            Else
              lChild.Flag = FlagUseMatchesType.Use_Unknown_NoMatch
            End If
          End If

          If lChildFlag = FlagUseMatchesType.Dominant OrElse lChildFlag = FlagUseMatchesType.Aliased_Matches Then
            Flag = FlagUseMatchesType.Aliased_Matches
          End If
        Next

      End If

    End If
  End Sub

  Public Sub SetIgnore(ByVal aFlag As FlagUseMatchesType)
    ' Aliased_Matches never upgrades a value still at Use_Unknown_NoMatch. With that flag, an
    ' unmatched child keeps its flag while matched ones take it; every other flag overwrites
    ' unconditionally.
    If aFlag <> FlagUseMatchesType.Aliased_Matches OrElse (aFlag = FlagUseMatchesType.Aliased_Matches AndAlso Flag <> FlagUseMatchesType.Use_Unknown_NoMatch) Then
      Flag = aFlag
    End If

    If HasSetItem Then
      For Each lChild As CharVal In SetItems
        lChild.SetIgnore(aFlag)
      Next
    End If
  End Sub

  ''' <summary>
  ''' Applies the flag to the children only and leaves this value's own Flag unchanged.
  ''' </summary>
  Public Sub SetIgnoreForSet(ByVal aFlag As FlagUseMatchesType)
    If HasSetItem Then
      For Each lChild As CharVal In SetItems
        lChild.SetIgnore(aFlag)
      Next
    Else
      Throw New CSAPConsAccessException("Method SetIgnoreForSet can only be called for when ther are set items.")
    End If
  End Sub

  Public Sub TranslateCharId(aParent As GAXL)
    If aParent Is Nothing Then Throw New ArgumentNullException("aParent", "Parameter aParent is nothing.")

    ' Only an exact, case-sensitive "KEYFIG" is passed as the key-figure case.
    Dim lIsKeyfig As Boolean = (String.Compare(CharId, "KEYFIG", StringComparison.InvariantCulture) = 0)

    m_CharId = aParent.FieldTranslate(Me.CharId, lIsKeyfig)
  End Sub
End Class
