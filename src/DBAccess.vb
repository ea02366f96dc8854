' Loads the values of one characteristic set from an Access database through DAO, and provides one
' shared DAO engine for the process. Load normalizes the ids, has the parent validate the aspect,
' characteristic, bindings and set, and then opens a query whose name is built from the
' characteristic id. It binds the dependents, the standard parameters and the set id, then copies
' each row of a read-only snapshot into the inherited value list. The singleton creates its engine
' lazily, once.
Imports SAPConsBase
Imports DAO = Microsoft.Office.Interop.Access.Dao

Friend Class CSetValues
    Inherits CCharBase


#Region " Interface methods "

    ''' Get all values that belong to a set and dependend objects
    Friend Sub Load(ByVal aParent As GAXL, _
                    ByVal aDB As DAO.Database, _
                    ByVal aAspectId As String, _
                    ByVal aCharId As String, _
                    ByVal aSetId As String, _
                    ByVal aBindingArray As IEnumerable(Of CCharIdValueId))

        ' A missing database is rejected before the list is cleared, so earlier contents survive
        ' this failure.
        If aDB Is Nothing Then
            Throw New NullReferenceException("Database connection is not available.")
        End If

        Dim objQueryDef As DAO.QueryDef = Nothing
        Dim objRecordset As DAO.Recordset = Nothing

        Try

            ' Clear list using internal values
            Me.m_Data.Clear()

            ' Normalizing first keeps the validated id, the query name and the parameter name
            ' consistent with each other.
            aCharId = MyGlobals.NormalizeID(aCharId)
            aSetId = MyGlobals.NormalizeID(aSetId)

            aParent.IsValidAspect(aAspectId)
            aParent.IsValidCharacteristic(aCharId)
            aParent.IsValidBinding(aBindingArray, aCharId, UsageType.SETVALUES)
            aParent.IsValidSet(aCharId, aSetId, aBindingArray)

            objQueryDef = MyGlobals.OpenQuery("GAXL_SET_VAL_" & aCharId, aDB)

            ' When OpenQuery returns Nothing, Load ends with an empty list and raises no error.
            If Not objQueryDef Is Nothing Then

                ' bind dependend objects and input parameter
                aParent.BindDependents(objQueryDef, aBindingArray)
                aParent.AddStdParameter(objQueryDef)

                ' The parameter name is "P" followed by the normalized characteristic id, matching
                ' the query name's suffix.
                objQueryDef.Parameters("P" & aCharId).Value = aSetId

                objRecordset = objQueryDef.OpenRecordset(DAO.RecordsetTypeEnum.dbOpenSnapshot, 0, DAO.RecordsetOptionEnum.dbReadOnly)
                ' check if the Recordset contains records
                If Not objRecordset.EOF Then
                    ' fill the record set
                    objRecordset.MoveLast()
                    objRecordset.MoveFirst()

                    While Not objRecordset.EOF
                        ' Each value id is normalized using the characteristic id and the row's
                        ' own length column.
                        Dim value_id As String = MyGlobals.NormalizeOutput(aParent, MyGlobals.GetString(objRecordset.Fields("value_id")), aCharId, MyGlobals.GetInt32(objRecordset.Fields("length")))
                        Dim descr As String = MyGlobals.NormalizeText(MyGlobals.GetString((objRecordset.Fields("descr"))))

                        Me.m_Data.Add(New CValue(value_id, descr))
                        objRecordset.MoveNext()
                    End While
                End If

            End If

        Catch exp As CSAPConsAccessException
            If GAXL.m_Logger.IsErrorEnabled Then GAXL.m_Logger.Error("Exception in method CSetValues.Load: ", exp)
            ' Access-specific failures are logged and rethrown as an ApplicationException carrying
            ' the parent's processed message.
            Throw New ApplicationException(aParent.ProcessError(exp))
        Catch exp As Exception
            ' Other failures discard any partly loaded values and rethrow the original exception
            ' unchanged.
            Me.m_Data.Clear()
            If GAXL.m_Logger.IsErrorEnabled Then GAXL.m_Logger.Error("Exception in method CSetValues.Load: ", exp)
            Throw
        Finally
            ' Either object can still be Nothing if the failure happened before it was opened.
            If Not objQueryDef Is Nothing Then
                objQueryDef.Close()
            End If
            If Not objRecordset Is Nothing Then
                objRecordset.Close()
            End If
        End Try

    End Sub

#End Region

End Class

Friend Class CSingleton
    Private Shared m_Instance As CSingleton
    Private Shared ReadOnly m_Lock As New Object()
    Private ReadOnly m_DBEngine As DAO.DBEngine
    Public Shared ReadOnly Property Instance As CSingleton
        Get
            ' The outer check skips locking once the instance exists, and the inner check stops
            ' two threads from both creating one.
            If m_Instance Is Nothing Then
                SyncLock m_Lock
                    If m_Instance Is Nothing Then
                        m_Instance = New CSingleton()
                    End If
                End SyncLock
            End If

            Return m_Instance
        End Get
    End Property

    Private Sub New()
        ' The constructor is private, so only Instance creates this engine, and it is shared by
        ' every caller.
        m_DBEngine = New DAO.DBEngine()
    End Sub

    Public ReadOnly Property DBEngine As DAO.DBEngine
        Get
            Return m_DBEngine
        End Get
    End Property
End Class
