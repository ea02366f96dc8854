Imports SAPConsBase
Imports DAO = Microsoft.Office.Interop.Access.Dao

''' <summary>
''' Loads the values for given characteristic.
''' </summary>
''' <remarks></remarks>
Friend Class CCharValues
  Inherits CCharBase

#Region "Public Methods"
  ''' <summary>
  ''' Load the values for given characteristic.
  ''' </summary>
  ''' <param name="aParent">The reference to GAXL needed for various checks and the processing of dependencies.</param>
  ''' <param name="aDB">A reference to the database.</param>
  ''' <param name="aAspectId">The aspect of the characteristic.</param>
  ''' <param name="aCharId">The characteristic for which the values should be loaded.</param>
  ''' <param name="aBindingArray">The binding to dependent characteristics.</param>
  ''' <remarks></remarks>
  Friend Sub Load(ByVal aParent As GAXL, ByVal aDB As DAO.Database, ByVal aAspectId As String, ByVal aCharId As String, ByVal aBindingArray As IEnumerable(Of CCharIdValueId))
    If (aDB Is Nothing) Then
      Throw New NullReferenceException("Database connection is not available.")
    End If

    Dim lQry As DAO.QueryDef = Nothing
    Dim lRst As DAO.Recordset = Nothing

    Try
      ' Cleared first so a missing query or an empty result leaves no values from a previous call.
      m_Data.Clear()
      aCharId = MyGlobals.NormalizeID(aCharId)

      'needed, just for the checks
      aParent.IsValidAspect(aAspectId)
      aParent.IsValidCharacteristic(aCharId)
      ' The binding is checked against Value usage; the set loader checks it against Set usage.
      aParent.IsValidBinding(aBindingArray, aCharId, UsageType.Value)

      ' When OpenQuery returns Nothing, the load ends with an empty list and no error.
      lQry = MyGlobals.OpenQuery("GAXL_CHAR_VAL_" & aCharId, aDB)
      If (lQry IsNot Nothing) Then
        ' Parameters must be bound before the recordset is opened, because the query is evaluated
        ' on opening.
        aParent.BindDependents(lQry, aBindingArray)

        lRst = lQry.OpenRecordset(DAO.RecordsetTypeEnum.dbOpenSnapshot, 0, DAO.RecordsetOptionEnum.dbReadOnly)
        If (lRst.EOF = True) Then
          'no values exist
          Return
        End If

        'obtain record count
        lRst.MoveLast(0)
        ' Returns to the first row after MoveLast, otherwise the loop would start past the data.
        lRst.MoveFirst()

        While (lRst.EOF = False)
          Dim lValue As String
          ' A null length passes Nothing to NormalizeOutput; only Long or Integer lengths are
          ' accepted, any other type aborts the whole load.
          If MyGlobals.IsDBNull(lRst.Fields("length")) Then
            lValue = MyGlobals.NormalizeOutput(aParent, MyGlobals.GetString(lRst.Fields("value_id")), aCharId, Nothing)
          Else
            If (lRst.Fields("length").Type = DAO.DataTypeEnum.dbLong OrElse lRst.Fields("length").Type = DAO.DataTypeEnum.dbInteger) Then
              lValue = MyGlobals.NormalizeOutput(aParent, MyGlobals.GetString(lRst.Fields("value_id")), aCharId, CInt(lRst.Fields("length").Value))
            Else
              Throw New ApplicationException("Unexpected type for field Length in the database - the type is " & CType(lRst.Fields("length").Type, DAO.DataTypeEnum).ToString())
            End If
          End If
          Dim lText As String = MyGlobals.NormalizeText(MyGlobals.GetString(lRst.Fields("descr")))

          m_Data.Add(New CValue(lValue, lText))

          lRst.MoveNext()
        End While
      End If

    Catch ex As CSAPConsAccessException
      If GAXL.m_Logger.IsErrorEnabled Then
        GAXL.m_Logger.Error("Exception in method CCharValues.Load: ", ex)
      End If
      ' Rethrown as ApplicationException carrying the processed message; the original exception is
      ' only logged.
      Throw New ApplicationException(aParent.ProcessError(ex))
    Catch ex As Exception
      m_Data.Clear()
      If GAXL.m_Logger.IsErrorEnabled Then
        GAXL.m_Logger.Error("Exception in method CCharValues.Load: ", ex)
      End If
      ' Throw without an argument keeps the original stack trace.
      Throw
    Finally
      ' The recordset is closed before the query it was opened from.
      If (lRst IsNot Nothing) Then
        lRst.Close()
      End If
      If (lQry IsNot Nothing) Then
        lQry.Close()
      End If
    End Try
  End Sub

#End Region 'Public Methods
End Class
