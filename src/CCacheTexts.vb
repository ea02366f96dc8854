Imports Microsoft.Office.Interop.Access.Dao

''' <summary>
''' Internal class used to access translated texts of messages.
''' </summary>
'''
''' <remarks>$Date$ $Revision$</remarks>
Friend Class CCacheTexts
  ''' <summary>
  ''' Local storage for readed data.
  ''' </summary>
  '''
  ''' <remarks>$Date$ $Revision$ $Author$</remarks>
  Private ReadOnly m_Data As Dictionary(Of String, String)

  ''' <summary>
  ''' Default class constructor.
  ''' </summary>
  '''
  ''' <remarks>$Date$ $Revision$</remarks>
  Public Sub New()
    MyBase.New()
    ' Text IDs are matched case-sensitively.
    m_Data = New Dictionary(Of String, String)(StringComparer.InvariantCulture)
  End Sub

  ''' <summary>
  ''' Access to local data.
  ''' </summary>
  ''' 
  ''' <value>
  ''' System.String.
  ''' </value>
  ''' 
  ''' <returns>
  ''' <para>Text for required message identifier.</para>
  ''' <para>If identifier of message does not exist, then text "TEXT_NOT_FOUND" will be return</para>
  ''' </returns>
  ''' 
  ''' <remarks>$Date$ $Revision$</remarks>
  Public Function GetText(aTextId As String) As String
    Dim Result As String

    ' A null or empty ID gives plain TEXT_NOT_FOUND; an unknown ID gives it with the ID in
    ' front, e.g. "X1: TEXT_NOT_FOUND".
    If String.IsNullOrEmpty(aTextId) Then
      Result = "TEXT_NOT_FOUND"
    Else
      Dim aData As String = String.Empty

      If m_Data.TryGetValue(aTextId, aData) Then
        Result = aData
      Else
        If GAXL.m_Logger.IsWarnEnabled Then
          GAXL.m_Logger.Warn("Method CCacheTexts.GetText: Cannot find a program text for aTextId = '" + aTextId + "'!")
        End If

        Result = aTextId + ": TEXT_NOT_FOUND"
      End If
    End If

    Return Result
  End Function

  ''' <summary>
  ''' Population class object by data from DB.
  ''' </summary>
  ''' <param name="aDB">Opened database with accessible structures and stored data.</param>
  '''
  ''' <exception cref="NullReferenceException">aDB DB is not available.</exception>
  '''
  ''' <remarks>$Date$ $Revision$</remarks>
  Friend Sub Load(aDB As Database)
    If aDB Is Nothing Then
      Throw New NullReferenceException("Database connection is not available.")
    End If

    Dim aRS As Recordset = Nothing

    'clear existing result
    m_Data.Clear()

    Try
      'open DAO recordset with tabs and columns of table
      aRS = aDB.OpenRecordset("GAXL_PROGRAM_TEXTS", RecordsetTypeEnum.dbOpenTable, 0, RecordsetOptionEnum.dbReadOnly)

      'count record in table
      aRS.MoveLast(0)
      aRS.MoveFirst()

      Dim aKey As String
      Dim aText As String

      'fill aspect data into table fields
      Do While Not aRS.EOF
        aKey = NormalizeID(GetString(aRS.Fields("text_id")))
        aText = NormalizeText(GetString(aRS.Fields("descr")))

        Try
          ' For duplicate keys the first row wins; later ones are logged and skipped without
          ' stopping the load.
          m_Data.Add(aKey, aText)
        Catch ex As System.ArgumentException
          If GAXL.m_Logger.IsWarnEnabled Then
            GAXL.m_Logger.Warn("Method CCacheTexts.Load: " + " The text with key = '" + aKey + "' already exist in dictionary.")
          End If
        End Try

        aRS.MoveNext()
      Loop

    Catch ex As Exception
      ' Drops texts added before the failure, so the cache is either complete or empty.
      m_Data.Clear()

      If GAXL.m_Logger.IsErrorEnabled Then
        GAXL.m_Logger.Error("Exception in method CCacheTexts.Load: ", ex)
      End If

      Throw New CSAPConsAccessException("Error while working with database.", ex)
    Finally
      If aRS IsNot Nothing Then
        aRS.Close()
      End If
    End Try
  End Sub
End Class
