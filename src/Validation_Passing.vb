Imports SAPConsBase

Partial Friend Class Validation

    Public Sub validate(ByVal aMessages As Collections.Generic.IList(Of CMessageInfo), _
                         ByVal aCheckBdwn As Boolean)
        If aMessages Is Nothing Then Throw New ArgumentNullException("aMessages", "Paramenter aMessages is Nothing.")

        Dim qTodo As Microsoft.Office.Interop.Access.Dao.QueryDef

        Dim strErrorText As String
        Dim newRS As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim zvTexts(9) As String
        Dim headerText As String
        Dim R3Messag As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

        Dim level As Integer
        Dim msgType As MessageType

        ' Any exception here, including a missing VAL_FILC_DB table, is dropped, and the per-row
        ' validation below runs instead.
        Try
            Dim filcTable As Microsoft.Office.Interop.Access.Dao.TableDef = m_DB.TableDefs("VAL_FILC_DB")
            Dim validation46 As New Validation_46(m_Parent, m_DB)


            validation46.Validate46(aMessages)
            Exit Sub

        Catch ex As Exception

        End Try


        g_TodoRS = m_DB.OpenRecordset("GAXL_VALIDATION_TODO")

        g_CheckBreakdown = aCheckBdwn

        g_FlagNoRules = String.Empty

        g_FlagEnd = String.Empty

        Call MyGlobals.ProfileInit()

        Do Until g_TodoRS.EOF

            Try

                InitValResult()

                CheckBreakdown()

                Check_T868()

                Valid_GoOn()

                Put_Val_Erg()

            Catch ex As CSAPConsAccessException
                ' Only CSAPConsAccessException is caught, so such a failure skips the rest of that
                ' row's steps and the loop moves on. Any other exception leaves validate.
                If ex.ErrorCode = ERR_VALIDATION Then
                    aMessages.Add(New CMessageInfo() With {.Row = -2, .Column = -2, .Message = get_message(ex.MessageID, ex.Parameter), .MessageType = MessageType.Err})
                Else
                    aMessages.Add(New CMessageInfo() With {.Row = -2, .Column = -2, .Message = get_message("0350", ex.ErrorCode.ToString(System.Globalization.CultureInfo.InvariantCulture), ex.MessageID), .MessageType = MessageType.Err})
                End If
            End Try

            Call g_TodoRS.MoveNext()
        Loop

        newRS = m_DB.OpenRecordset("select descr from GAXL_PROGRAM_TEXTS where text_id like ""ZV[0-9]"" order by text_id")

        Do While Not newRS.EOF

            ' AbsolutePosition counts from 0 in text_id order, so ZVn lands at index n only when
            ' every lower ZV row exists.
            zvTexts(newRS.AbsolutePosition Mod 10) = newRS.Fields("descr").Value.ToString

            newRS.MoveNext()

        Loop
        newRS.Close()

        newRS = m_DB.OpenRecordset("Select descr from GAXL_PROGRAM_TEXTS where text_id = ""ZVA""")

        If newRS.EOF Then
            ' Fallback template for MyGlobals.R3Message when no ZVA text exists.
            strErrorText = "&0 &1 &2 &3 &4"
        Else
            strErrorText = newRS.Fields("descr").Value.ToString
        End If

        newRS.Close()

        newRS = m_DB.OpenRecordset("Select descr from GAXL_PROGRAM_TEXTS where text_id = ""ZMT""")

        If newRS.EOF Then
            g_MissText = "No information available"
        Else
            g_MissText = newRS.Fields("descr").Value.ToString
        End If

        newRS.Close()

        ' The first loop left g_TodoRS at EOF; the message pass reads the same rows again, if any.
        If g_TodoRS.RecordCount > 0 Then g_TodoRS.MoveFirst()

        qTodo = m_DB.QueryDefs("GAXL_VALIDATION_RESULT")

        Do Until g_TodoRS.EOF

            ' HB selects the header text and must be between 0 and 9, the bounds of zvTexts.
            headerText = zvTexts(CInt(g_TodoRS.Fields("HB").Value))

            aMessages.Add(New CMessageInfo() With {.Row = -2, .Column = -2, .Message = MyGlobals.R3Message(g_TodoRS, headerText), .MessageType = MessageType.Info})
            MyGlobals.ReplaceParameterQuery(qTodo, g_TodoRS)

            R3Messag = qTodo.OpenRecordset()

            Do While Not R3Messag.EOF

                level = CInt(MyGlobals.GetInt(R3Messag.Fields("level")))

                ' Level 0 is an error, 1 a warning and 2 an information message. Any other level
                ' is logged and treated as an error.
                Select Case level
                    Case 0
                        msgType = MessageType.Err
                    Case 1
                        msgType = MessageType.Wrn
                    Case 2
                        msgType = MessageType.Info
                    Case Else
                        GAXL.m_Logger.Error("Cannot recognize the message type (0=error, 1=warning, 2=info), current value: " & level)
                        msgType = MessageType.Err
                End Select

                aMessages.Add(New CMessageInfo() With {.Row = -2, .Column = -2, .Message = MyGlobals.R3Message(R3Messag, strErrorText), .MessageType = msgType})

                Call R3Messag.MoveNext()
            Loop
            R3Messag.Close()

            Call g_TodoRS.MoveNext()
        Loop

        g_TodoRS.Close()
        qTodo.Close()


        Call MyGlobals.ProfilePrint()

    End Sub

End Class
