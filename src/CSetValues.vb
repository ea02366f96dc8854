' Loads the values of one set of a characteristic from a DAO database into the inherited m_Data
' list. Load clears old data, normalizes the IDs and has the parent check the aspect,
' characteristic, binding and set. It then runs a per-characteristic query, binding dependents,
' standard parameters and the set ID. Each row becomes a CValue.
Imports DAO = Microsoft.Office.Interop.Access.Dao
Imports SAPConsBase

Friend Class CSetValues
    Inherits CCharBase

    Friend Sub Load(ByVal aParent As GAXL, ByVal aDB As DAO.Database, ByVal aAspectId As String, ByVal aCharId As String, ByVal aSetId As String, ByVal aBindingArray As IEnumerable(Of CCharIdValueId))

        If aDB Is Nothing Then _
            Throw New NullReferenceException("Database connection is not available.")

        Dim l_qdf As DAO.QueryDef = Nothing
        Dim l_rst As DAO.Recordset = Nothing

        Try

            Me.m_Data.Clear()

            ' Normalized IDs are used both for the checks and to build the query name and the "P"
            ' parameter name.
            aCharId = MyGlobals.NormalizeID(aCharId)
            aSetId = MyGlobals.NormalizeID(aSetId)

            Call aParent.IsValidAspect(aAspectId)
            Call aParent.IsValidCharacteristic(aCharId)
            Call aParent.IsValidBinding(aBindingArray, aCharId, UsageType.AnyUsage)
            Call aParent.IsValidSet(aCharId, aSetId, aBindingArray)

            l_qdf = MyGlobals.OpenQuery("GAXL_SET_VAL_" & aCharId, aDB)

            ' If no query is returned, Load ends quietly with m_Data empty.
            If l_qdf IsNot Nothing Then

                Call aParent.BindDependents(l_qdf, aBindingArray)
                Call aParent.AddStdParameter(l_qdf)
                l_qdf.Parameters("P" & aCharId).Value = aSetId

                l_rst = l_qdf.OpenRecordset(DAO.RecordsetTypeEnum.dbOpenSnapshot, 0, DAO.RecordsetOptionEnum.dbReadOnly)

                If Not l_rst.EOF Then

                    ' Moving to the last record and back fills the snapshot before the loop reads
                    ' from the first record.
                    l_rst.MoveLast()
                    l_rst.MoveFirst()

                    While Not l_rst.EOF

                        ' The row's length field is passed along with the characteristic to shape
                        ' the value ID.
                        Dim l_ValueId As String = MyGlobals.NormalizeOutput(aParent, MyGlobals.GetString(l_rst.Fields("value_id")), aCharId, MyGlobals.GetInt32(l_rst.Fields("length")))
                        Dim l_Descr As String = MyGlobals.NormalizeText(MyGlobals.GetString(l_rst.Fields("descr")))

                        Me.m_Data.Add(New CValue(l_ValueId, l_Descr))

                        l_rst.MoveNext()
                    End While
                End If
            End If

        Catch l_ex As CSAPConsAccessException

            If GAXL.m_Logger.IsErrorEnabled Then GAXL.m_Logger.Error("Exception in method CSetValues.Load: ", l_ex)

            ' The access error becomes an ApplicationException carrying the parent's processed
            ' message.
            Throw New ApplicationException(aParent.ProcessError(l_ex))

        Catch l_ex As Exception

            ' Rows added before the failure are discarded, and Throw keeps the original stack.
            Me.m_Data.Clear()

            If GAXL.m_Logger.IsErrorEnabled Then GAXL.m_Logger.Error("Exception in method CSetValues.Load: ", l_ex)

            Throw

        Finally

            If l_qdf IsNot Nothing Then l_qdf.Close()
            If l_rst IsNot Nothing Then l_rst.Close()

        End Try

    End Sub

End Class
