' Stand-in for the host's base library SAPConsBase (which cannot be had).
' This file holds the enumerations. Names that different parts of the connector spell
' differently are aliases of one value.

''' <summary>Usages of a characteristic, as flags. Value/SingleValues and Set/Sets are one
''' usage each; AnyUsage, SETVALUES and AllSelections stand for all four.</summary>
<Flags>
Public Enum UsageType
  Value = 1
  SingleValues = Value
  [Set] = 2
  Sets = [Set]
  Hierarchy = 4
  Attribute = 8
  AnyUsage = Value Or [Set] Or Hierarchy Or Attribute
  SETVALUES = AnyUsage
  AllSelections = AnyUsage
End Enum

''' <summary>Where a vector sits: fixed (no axis), on the X axis (head) or on the Y axis (items).</summary>
Public Enum DirectionType
  None = 0
  FIXED = None
  X = 1
  X_AXIS = X
  InHead = X
  Y = 2
  Y_AXIS = Y
  InItem = Y
End Enum

''' <summary>How signs of key figure values are handled.</summary>
Public Enum SignHandlingType
  NORMAL = 0
  INVERT = 1
  AUTO_CONSOLIDATION = 2
  ATTRIBUTE_TABLE = 3
  Reverse = 4
  Plus = 5
  Minus = 6
End Enum

''' <summary>Kind of a message handed back to the host.</summary>
Public Enum MessageType
  [Error] = 0
  Err = [Error]
  Warning = 1
  Wrn = Warning
  Info = 2
  Success = 3
End Enum

''' <summary>Outcome of SetData and Updateable.</summary>
Public Enum SetDataResultType
  Success = 0
  Successful = Success
  Failure = 1
  Failed = Failure
End Enum

''' <summary>Update modes of an aspect.</summary>
Public Enum UpdateModeType
  ReadFromDb = 0
  Unconditional = 1
End Enum

''' <summary>Which text the host asks for.</summary>
Public Enum TextType
  Name = 0
End Enum

''' <summary>Texts a characteristic offers.</summary>
Public Enum TextTypes
  Name = 0
End Enum

''' <summary>Lazy compound setting of a characteristic (a byte from the database).</summary>
Public Enum LazyCompoundType
  None = 0
End Enum

