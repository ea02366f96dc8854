' Stand-in for the host's base library SAPConsBase (which cannot be had).
' This file holds the classes for reading and writing data: CVector, CDataInstance, CMessageInfo,
' CGetDataResult, CSetDataResult, CGetMassDataResult and CSortDef.

''' <summary>A selection the host passes: a characteristic value on an axis or fixed.</summary>
Public Class CVector
  Public Property CharId As String
  Public Property ValueId As String
  Public Property Direction As DirectionType
  Public Property IsSet As Boolean
  Public Property IsNode As Boolean
  Public Property CanIgnore As Boolean
  Public Property HierId As String
  Public Property ParentCharId As String
  Public Property CompoundChar As String
End Class

''' <summary>One cell of data: Value is scaled by 10 ^ DecimalPlaces.</summary>
Public Class CDataInstance
  Public Property Row As Integer
  Public Property Column As Integer
  Public Property Value As Long
  Public Property DecimalPlaces As Integer
  Public Property Unit As String
End Class

''' <summary>A message for the host, optionally about one cell.</summary>
Public Class CMessageInfo
  Public Property Row As Integer
  Public Property Column As Integer
  Public Property Message As String
  Public Property MessageType As MessageType
End Class

''' <summary>Result of GetData.</summary>
Public Class CGetDataResult
  Private ReadOnly m_Data As New List(Of CDataInstance)
  Private ReadOnly m_Messages As New List(Of CMessageInfo)

  Public ReadOnly Property Data As List(Of CDataInstance)
    Get
      Return m_Data
    End Get
  End Property

  Public ReadOnly Property Messages As List(Of CMessageInfo)
    Get
      Return m_Messages
    End Get
  End Property

  Public Property Exception As String
End Class

''' <summary>Result of SetData and Updateable.</summary>
Public Class CSetDataResult
  Private m_Messages As New List(Of CMessageInfo)

  Public ReadOnly Property Messages As List(Of CMessageInfo)
    Get
      Return m_Messages
    End Get
  End Property

  Public Property Exception As String
  Public Property SuccessFlag As SetDataResultType

  ''' <summary>Back to the state of a new result.</summary>
  Public Sub Clear()
    m_Messages.Clear()
    Exception = Nothing
    SuccessFlag = SetDataResultType.Success
  End Sub

  ''' <summary>A copy with its own Messages list.</summary>
  Public Function Clone() As CSetDataResult
    Dim lCopy As CSetDataResult = DirectCast(MemberwiseClone(), CSetDataResult)
    lCopy.m_Messages = New List(Of CMessageInfo)(m_Messages)
    Return lCopy
  End Function
End Class

''' <summary>Result of GetMassData.</summary>
Public Class CGetMassDataResult
End Class

''' <summary>Sort order for GetMassData.</summary>
Public Class CSortDef
End Class
