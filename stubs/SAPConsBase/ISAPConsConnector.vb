' Stand-in for the host's base library SAPConsBase (which cannot be had).
' This file holds ISAPConsConnector, the interface a connector implements for the host.

Public Interface ISAPConsConnector
  Function GetProgramText(ByVal aTextId As String) As String
  Sub Quit()
  Function Logon(ByVal aLogonData As CLogonData) As Boolean
  Function AspectList() As IEnumerable(Of CAspectInstance)
  Function Aspect(ByVal aAspectId As String) As CAspectInstance
  Function AspectDefinitionList(ByVal aAspectId As String) As IEnumerable(Of CCharDefinition)
  Function DependantChar(ByVal aAspectId As String, ByVal aCharId As String,
                         ByVal aUsage As UsageType) As IEnumerable(Of String)
  Function CharValueList(ByVal aAspectId As String, ByVal aCharId As String,
                         ByVal aBindingArray As IEnumerable(Of CCharIdValueId),
                         ByVal aTextType As TextType) As IEnumerable(Of CValue)
  Function CharSetList(ByVal aAspectId As String, ByVal aCharId As String,
                       ByVal aBindingArray As IEnumerable(Of CCharIdValueId)) As IEnumerable(Of CValue)
  Function CharHierarchyList(ByVal aAspectId As String, ByVal aCharId As String,
                             ByVal aBindingArray As IEnumerable(Of CCharIdValueId)) As IEnumerable(Of CValue)
  Function CharAttributeList(ByVal aAspectId As String, ByVal aCharId As String,
                             ByVal aBindingArray As IEnumerable(Of CCharIdValueId)) As IEnumerable(Of CValue)
  Function SetValues(ByVal aAspectId As String, ByVal aCharId As String, ByVal aSetId As String,
                     ByVal aBindingArray As IEnumerable(Of CCharIdValueId),
                     ByVal aTextType As TextType) As IEnumerable(Of CValue)
  Function AttributeValue(ByVal aAspectId As String, ByVal aCharId As String, ByVal aAttribId As String,
                          ByVal aCharValue As String,
                          ByVal aBindingArray As IEnumerable(Of CCharIdValueId)) As String
  Function HierarchyValues(ByVal aAspectId As String, ByVal aCharId As String, ByVal aHierId As String,
                           ByVal aBindingArray As IEnumerable(Of CCharIdValueId),
                           ByVal aTextType As TextType,
                           Optional ByVal aInvalidate As Boolean = False) As IEnumerable(Of CHryValue)
  Function GetData(ByVal aAspectId As String, ByVal aSignHandling As SignHandlingType,
                   ByVal aReturnUnits As Boolean,
                   ByVal aVectors As IEnumerable(Of CVector)) As CGetDataResult
  Function SetData(ByVal aAspectId As String, ByVal aTestrun As Boolean,
                   ByVal aSignHandling As SignHandlingType, ByVal aValidate As Boolean,
                   ByVal aVectors As IEnumerable(Of CVector),
                   ByVal aData As IEnumerable(Of CDataInstance), ByVal aUpdateMode As UpdateModeType,
                   Optional ByVal aIsLast As Boolean = True,
                   Optional ByVal aCallNo As Integer = 0) As CSetDataResult
  Function Updateable(ByVal aAspectId As String,
                      ByVal aVectors As IEnumerable(Of CVector)) As CSetDataResult
  Function GetMassData(ByVal aAspectId As String, ByVal aSignHandling As SignHandlingType,
                       ByVal aReturnUnits As Boolean, ByVal aAddDefaults As Boolean,
                       ByVal aAdjustToItgrp As Boolean, ByVal aVectors As IEnumerable(Of CVector),
                       ByVal aSortDef As IEnumerable(Of CSortDef)) As CGetMassDataResult
  Function Documentation() As CDocuInstance
End Interface
