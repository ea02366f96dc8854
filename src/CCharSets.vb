Imports SAPConsBase
Imports DAO = Microsoft.Office.Interop.Access.Dao

''' <summary>
''' Loads the values for the set of a given characteristic.
''' </summary>
''' <remarks></remarks>
Friend Class CCharSets
  Inherits CCharBase

#Region "Public Methods"
  ''' <summary>
  ''' Load the values for the set of a given characteristic. 
  ''' </summary>
  ''' <param name="aParent">The reference to GAXL needed for various checks and the processing of dependencies.</param>
  ''' <param name="aDB">A reference to the database.</param>
  ''' <param name="aAspectId">The aspect of the characteristic.</param>
  ''' <param name="aCharId">The characteristic which set values should be loaded.</param>
  ''' <param name="aBindingArray">The binding to dependent characteristics.</param>
  ''' <remarks></remarks>
  Friend Sub Load(ByVal aParent As GAXL, ByVal aDB As DAO.Database, ByVal aAspectId As String, ByVal aCharId As String, ByVal aBindingArray As IEnumerable(Of CCharIdValueId))
    If (aDB Is Nothing) Then
      Throw New NullReferenceException("Database connection is not available.")
    End If

    Dim lQry As DAO.QueryDef = Nothing
    Dim lRst As DAO.Recordset = Nothing

    Try
      m_Data.Clear()
      aCharId = MyGlobals.NormalizeID(aCharId)

      'needed, just for the checks
      aParent.IsValidAspect(aAspectId)
      aParent.IsValidCharacteristic(aCharId)
      ' The binding is checked against Set usage, not Value usage.
      aParent.IsValidBinding(aBindingArray, aCharId, UsageType.Set)

      ' A missing query yields an empty list rather than an error.
      lQry = MyGlobals.OpenQuery("GAXL_CHAR_SET_" & aCharId, aDB)
      If (lQry IsNot Nothing) Then
        aParent.BindDependents(lQry, aBindingArray)

        lRst = lQry.OpenRecordset(DAO.RecordsetTypeEnum.dbOpenSnapshot, 0, DAO.RecordsetOptionEnum.dbReadOnly)
        If (lRst.EOF = True) Then
          'no values exist
          Return
        End If

        'obtain record count
        lRst.MoveLast(0)
        ' Returns to the first row after MoveLast so the loop reads every record.
        lRst.MoveFirst()

        While (lRst.EOF = False)
          ' Columns are read by position, so the query must return the set id first and its text
          ' second; the names do not matter.
          Dim lValue As String = MyGlobals.NormalizeID(MyGlobals.GetString(lRst.Fields(0)))
          Dim lText As String = MyGlobals.NormalizeText(MyGlobals.GetString(lRst.Fields(1)))

          m_Data.Add(New CValue(lValue, lText))

          lRst.MoveNext()
        End While
      End If

    Catch ex As CSAPConsAccessException
      If GAXL.m_Logger.IsErrorEnabled Then
        GAXL.m_Logger.Error("Exception in method CCharSets.Load: ", ex)
      End If
      ' Rethrown as ApplicationException with the message from ProcessError; the original is only
      ' logged.
      Throw New ApplicationException(aParent.ProcessError(ex))
    Catch ex As Exception
      m_Data.Clear()
      If GAXL.m_Logger.IsErrorEnabled Then
        GAXL.m_Logger.Error("Exception in method CCharSets.Load:", ex)
      End If
      Throw
    Finally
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
