' Stand-in for the host's base library SAPConsBase (which cannot be had).
' This file holds the classes for logon data and master data: CLogonData, CAspectInstance,
' CCharDefinition, CDepCharDefinition, CValue, CHryValue, CCharIdValueId and CDocuInstance.

''' <summary>Logon data the host fills in and hands to Logon.</summary>
Public Class CLogonData
  Public Sub New()
  End Sub

  Public Property User As String
  Public Property Password As String
  ''' <summary>Path of the database file.</summary>
  Public Property SystemId As String
  Public Property AccessUser As String
  Public Property AccessPassword As String
End Class

''' <summary>One aspect and its capabilities.</summary>
Public Class CAspectInstance
  Public Property AspectID As String
  Public Property AspectDescription As String
  Public Property NoSets As Boolean
  Public Property NoHierarchies As Boolean
  Public Property NoAttributes As Boolean
  Public Property NoPost As Boolean
  Public Property NoValidate As Boolean
  Public Property NoPivot As Boolean
  Public Property NoSignHandling As Boolean
  Public Property HasMassInterface As Boolean
  Public Property UpdateModes As UpdateModeType

  Public Function Clone() As CAspectInstance
    Return DirectCast(MemberwiseClone(), CAspectInstance)
  End Function
End Class

''' <summary>Definition of one characteristic of an aspect. Connectors derive from it.</summary>
Public Class CCharDefinition
  Public Property CharId As String
  Public Property IsSummable As Boolean
  Public Property Description As String
  Public Property IsVisible As Boolean
  Public Property HasSingle As Boolean
  Public Property HasSet As Boolean
  Public Property HasHierarchy As Boolean
  Public Property HasAttribute As Boolean
  Public Property IsNewGroup As Boolean
  Public Property LazyCompound As LazyCompoundType
  Public Property TextTypes As TextTypes

  ''' <summary>A shallow copy of the same run-time type.</summary>
  Public Function Clone() As CCharDefinition
    Return DirectCast(MemberwiseClone(), CCharDefinition)
  End Function
End Class

''' <summary>A characteristic (DepCharId) that depends on another (CharId), per usage.</summary>
Public Class CDepCharDefinition
  Private m_Usage As UsageType

  Public Property CharId As String
  Public Property DepCharId As String

  ''' <summary>True when any flag of aUsage is stored; setting stores or clears the flags of aUsage.</summary>
  Public Property Usage(ByVal aUsage As UsageType) As Boolean
    Get
      Return (m_Usage And aUsage) <> 0
    End Get
    Set(ByVal value As Boolean)
      If value Then
        m_Usage = m_Usage Or aUsage
      Else
        m_Usage = m_Usage And Not aUsage
      End If
    End Set
  End Property
End Class

''' <summary>A value (Id) with its text.</summary>
Public Class CValue
  Private ReadOnly m_Id As String
  Private ReadOnly m_Text As String

  Public Sub New(ByVal aId As String, ByVal aText As String)
    m_Id = aId
    m_Text = aText
  End Sub

  Public ReadOnly Property Id As String
    Get
      Return m_Id
    End Get
  End Property

  Public ReadOnly Property Text As String
    Get
      Return m_Text
    End Get
  End Property
End Class

''' <summary>One node of a hierarchy, flattened depth first.</summary>
Public Class CHryValue
  Public Property Value As String
  Public Property ValueDesc As String
  Public Property IsLeaf As Boolean
  Public Property HierLevel As Integer
  Public Property ParentCharId As String
  Public Property NodeCharId As String
  Public Property CompoundChar As String
End Class

''' <summary>A binding: characteristic and value.</summary>
Public Class CCharIdValueId
  Public Property CharId As String
  Public Property ValueId As String
End Class

''' <summary>Documentation of a connector's database. Connectors derive from it.</summary>
Public Class CDocuInstance
  Public Property Database As String
  Public Property User As String
  Public Property Version As String
  Public Property DbVersion As String
  Public Property QueryDate As String
End Class
