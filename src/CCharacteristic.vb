Option Strict On
Option Explicit On
Option Infer Off

Imports System.Linq
Imports SAPConsBase

''' <summary>
''' Loads the members of a characteristic's value sets through the query GAXL_CHAR_SET_ plus the
''' normalized characteristic ID. Columns are read by position, so the query must return the ID
''' first and the description second.
''' </summary>
Friend Class CCharSets
    Inherits CCharBase

#Region " Public Methods and Properties "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Loads the characteristic possible values.
    ''' </summary>
    ''' <param name="aDB">Database connection.</param>
    ''' <param name="aParent">Parent object.</param>
    ''' <param name="aAspectId">ID of the aspect.</param>
    ''' <param name="aCharId">ID of the characteristic.</param>
    ''' <param name="aBindingArray">Binding for needed dependent characteristics
    ''' or <c>null</c> if there is no dependent characteristic.</param>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Friend Sub Load(ByVal aParent As GAXL, ByVal aDB As Microsoft.Office.Interop.Access.Dao.Database,
                ByVal aAspectId As String, ByVal aCharId As String, ByVal aBindingArray As IEnumerable(Of CCharIdValueId))

        ' Thrown before the Try block, so a missing connection is neither logged nor converted to
        ' an ApplicationException.
        If aDB Is Nothing Then
            Throw New NullReferenceException("Database connection is not available.")
        End If
        Dim oQDef As Microsoft.Office.Interop.Access.Dao.QueryDef = Nothing
        Dim oRS As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

        Try
            ' clear the complete dictionary
            m_Data.Clear()

            ' check method attributes for validity
            aCharId = NormalizeID(aCharId)
            ' Validation uses the normalized ID, which is also the form appended to the query
            ' name.
            aParent.IsValidAspect(aAspectId)
            aParent.IsValidCharacteristic(aCharId)
            ' The binding is validated for set usage, while CCharValues.Load validates the same
            ' arguments for single-value usage.
            aParent.IsValidBinding(aBindingArray, aCharId, UsageType.Sets)

            ' open query for possible values 
            oQDef = OpenQuery("GAXL_CHAR_SET_" & aCharId, aDB)

            ' When no query definition comes back, the load ends without error and the list stays
            ' empty.
            If Not oQDef Is Nothing Then
                ' bind dependent characteristic
                aParent.BindDependents(oQDef, aBindingArray)

                ' open result set 
                oRS = oQDef.OpenRecordset(Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenSnapshot, 0, Microsoft.Office.Interop.Access.Dao.RecordsetOptionEnum.dbReadOnly)

                ' if the characteristic has no value, the datatype is null
                If oRS.EOF Then
                    ' Leaving here still runs the Finally block, and the list stays empty.
                    Exit Sub
                End If

                ' read result set 
                oRS.MoveLast(0)
                ' MoveLast makes DAO fetch the whole snapshot. Without MoveFirst the loop would
                ' start on the last record and load only that one.
                oRS.MoveFirst()
                While Not oRS.EOF
                    m_Data.Add(New CValue(NormalizeID(GetString(oRS.Fields(0))), NormalizeText(GetString(oRS.Fields(1)))))
                    oRS.MoveNext()
                End While
            End If

            ' release result sets and query etc...
        Catch ex As CSAPConsAccessException
            If GAXL.m_Logger.IsErrorEnabled Then GAXL.m_Logger.Error("Exception in method CCharSets.Load: ", ex)
            ' Only the text from ProcessError travels on; the original exception survives only in
            ' the log.
            Throw New ApplicationException(aParent.ProcessError(ex))
        Catch ex As Exception
            ' Any other failure discards the rows read so far and rethrows with the original
            ' stack.
            m_Data.Clear()
            If GAXL.m_Logger.IsErrorEnabled Then GAXL.m_Logger.Error("Exception in method CCharSets.Load:", ex)
            Throw
        Finally
            If Not oRS Is Nothing Then
                oRS.Close()
            End If
            If Not oQDef Is Nothing Then
                oQDef.Close()
            End If
        End Try
    End Sub

#End Region

End Class

''' -----------------------------------------------------------------------------
''' <summary>
''' This class contains a list of all values of a characteristic.
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
''' </history>
''' -----------------------------------------------------------------------------
Friend Class CCharValues
    Inherits CCharBase

#Region " Public Methods and Properties "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Loads the characteristic possible values.
    ''' </summary>
    ''' <param name="aDB">Database connection.</param>
    ''' <param name="aParent">Parent object.</param>
    ''' <param name="aAspectId">ID of the aspect.</param>
    ''' <param name="aCharId">ID of the characteristic.</param>
    ''' <param name="aBindingArray">Binding for needed dependent characteristics
    ''' or <c>null</c> if there is no dependent characteristic.</param>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Friend Sub Load(ByVal aParent As GAXL, ByVal aDB As Microsoft.Office.Interop.Access.Dao.Database,
                ByVal aAspectId As String, ByVal aCharId As String, ByVal aBindingArray As IEnumerable(Of CCharIdValueId))

        If aDB Is Nothing Then
            Throw New NullReferenceException("Database connection is not available.")
        End If
        Dim oQDef As Microsoft.Office.Interop.Access.Dao.QueryDef = Nothing
        Dim oRS As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

        Try
            ' clear the complete dictionary
            m_Data.Clear()

            ' check method attributes for validity
            aCharId = NormalizeID(aCharId)
            aParent.IsValidAspect(aAspectId)
            aParent.IsValidCharacteristic(aCharId)
            aParent.IsValidBinding(aBindingArray, aCharId, UsageType.SingleValues)

            ' open query for possible values 
            oQDef = OpenQuery("GAXL_CHAR_VAL_" & aCharId, aDB)

            If Not oQDef Is Nothing Then
                ' bind dependent characteristic
                aParent.BindDependents(oQDef, aBindingArray)

                ' open result set 
                oRS = oQDef.OpenRecordset(Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenSnapshot, _
                                          0, Microsoft.Office.Interop.Access.Dao.RecordsetOptionEnum.dbReadOnly)

                ' if the characteristic has no value, the datatype is null
                If Not oRS.EOF Then

                    ' read result set 
                    oRS.MoveLast(0)
                    oRS.MoveFirst()
                    While Not oRS.EOF
                        Dim sKey As String
                        If IsDBNull(oRS.Fields("length")) Then
                            ' Keys go through NormalizeOutput with the characteristic and its
                            ' length, not through NormalizeID as for sets. The query must expose
                            ' the columns value_id, length and descr by name.
                            sKey = NormalizeOutput(aParent, GetString(oRS.Fields("value_id")), aCharId, Nothing)
                        ElseIf oRS.Fields("length").Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbInteger _
                           OrElse oRS.Fields("length").Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbLong Then
                            ' DAO dbInteger is 16 bit and dbLong is 32 bit, so CInt cannot
                            ' overflow here.
                            sKey = NormalizeOutput(aParent, GetString(oRS.Fields("value_id")), aCharId, CInt(oRS.Fields("length").Value))
                        Else
                            ' Any other column type aborts the whole load, and the general handler
                            ' then empties the list.
                            Throw New ApplicationException("Unexpected type for field Length in the database - the type is " & CType(oRS.Fields("length").Type, Microsoft.Office.Interop.Access.Dao.DataTypeEnum).ToString())
                        End If
                        Dim sDescr As String = NormalizeText(GetString(oRS.Fields("descr")))
                        m_Data.Add(New CValue(sKey, sDescr))
                        oRS.MoveNext()
                    End While
                End If
            End If

            ' release result sets and query etc...
        Catch ex As CSAPConsAccessException
            If GAXL.m_Logger.IsErrorEnabled Then GAXL.m_Logger.Error("Exception in method CCharValues.Load: ", ex)
            Throw New ApplicationException(aParent.ProcessError(ex))
        Catch ex As Exception
            m_Data.Clear()
            If GAXL.m_Logger.IsErrorEnabled Then GAXL.m_Logger.Error("Exception in method CCharValues.Load: ", ex)
            Throw
        Finally
            If Not oRS Is Nothing Then
                oRS.Close()
            End If
            If Not oQDef Is Nothing Then
                oQDef.Close()
            End If
        End Try
    End Sub

#End Region

End Class

''' -----------------------------------------------------------------------------
''' <summary>
''' The class contains a list of dependent characteristics per characteristic.
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
''' </history>
''' -----------------------------------------------------------------------------
Friend Class CDependentChar
    ''' <summary>
    ''' One entry per row of GAXL_CHAR_DEPEND, kept in table order; a characteristic with several
    ''' dependents has several entries.
    ''' </summary>
    Private ReadOnly m_Data As List(Of CDepCharDefinition)

#Region " Constructor "

    Public Sub New()

        MyBase.new()

        m_Data = New List(Of CDepCharDefinition)

    End Sub

#End Region

#Region " Other Methods "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Load dependent characteristic from database
    ''' </summary>
    ''' <param name="aDB">Database connection.</param>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Friend Sub Load(ByVal aDB As Microsoft.Office.Interop.Access.Dao.Database)

        ' Checked before the list is cleared, so a missing connection keeps the previous contents.
        If aDB Is Nothing Then
            Throw New NullReferenceException("Database connection is not available.")
        End If
        Dim oRS As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing


        ' clear the complete dictionary
        m_Data.Clear()

        Try
            ' Reads the table directly as a read-only table-type recordset, looping until EOF
            ' without MoveLast.
            oRS = aDB.OpenRecordset("GAXL_CHAR_DEPEND", Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenTable, 0, Microsoft.Office.Interop.Access.Dao.RecordsetOptionEnum.dbReadOnly)

            ' read result set
            While Not oRS.EOF
                Dim depChar As New CDepCharDefinition
                depChar.CharId = NormalizeID(GetString(oRS.Fields("char_id")))
                depChar.DepCharId = NormalizeID(GetString(oRS.Fields("depchar_id")))
                ' A table with only char_id and depchar_id makes each dependency apply to every
                ' usage. With more columns, all four usage columns must exist or the whole load
                ' fails.
                If oRS.Fields.Count > 2 Then
                    depChar.Usage(UsageType.SingleValues) = GetBoolean(oRS.Fields("single_value"))
                    depChar.Usage(UsageType.Hierarchy) = GetBoolean(oRS.Fields("hierarchy"))
                    depChar.Usage(UsageType.Sets) = GetBoolean(oRS.Fields("Set"))
                    depChar.Usage(UsageType.Attribute) = GetBoolean(oRS.Fields("Attribute"))
                Else
                    depChar.Usage(UsageType.SingleValues) = True
                    depChar.Usage(UsageType.Hierarchy) = True
                    depChar.Usage(UsageType.Sets) = True
                    depChar.Usage(UsageType.Attribute) = True
                End If

                m_Data.Add(depChar)
                oRS.MoveNext()
            End While
        Catch ex As Exception
            m_Data.Clear()
            If GAXL.m_Logger.IsErrorEnabled Then GAXL.m_Logger.Error("Exception in method CDependentChar.Load: ", ex)
            ' Every failure leaves the list empty and surfaces as CSAPConsAccessException with the
            ' cause as inner exception.
            Throw New CSAPConsAccessException("Error while working with database.", ex)
        Finally
            If Not oRS Is Nothing Then
                oRS.Close()
            End If
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Retrieves a list of dependent characteristic.
    ''' </summary>
    ''' <param name="aCharId">ID of characteristic.</param>
    ''' <param name="aUsage">Usage of dependent characteristics.</param>
    ''' <returns>Collection with ValueIDs.</returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Friend Function GetDepCharList(ByVal aCharId As String, ByVal aUsage As UsageType) As IEnumerable(Of String)

        aCharId = NormalizeID(aCharId)
        ' Both sides are normalized IDs. The result is a new list, so a later Load does not change
        ' it, and an unknown characteristic yields an empty list.
        Return (From p In m_Data Where p.CharId.CompareTo(aCharId) = 0 AndAlso p.Usage(aUsage) Select (p.DepCharId)).ToList()

    End Function

    ''' <summary>
    ''' all dependent characteristics
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Friend ReadOnly Property DepChars() As IEnumerable(Of CDepCharDefinition)
        Get
            ' Returns the internal list itself, so a later Load changes what the caller sees.
            Return m_Data
        End Get
    End Property

#End Region

End Class
