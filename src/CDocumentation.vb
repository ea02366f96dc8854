' Fills this documentation record with facts about the open Access database and the session:
' database name, user, assembly version, Access version and build, and the newest LastUpdated time
' among GAXL objects. Each value is read in its own Try block, so a failing lookup stores its
' exception message in that field and the remaining fields are still filled.
Option Explicit On
Option Strict On
Option Infer Off

Imports SAPConsBase


Friend Class CDocumentation
    Inherits CDocuInstance

    Friend Sub Load(ByVal aParent As GAXL, ByVal aWS As Microsoft.Office.Interop.Access.Dao.Workspace, ByVal aDB As Microsoft.Office.Interop.Access.Dao.Database)

        Try
            Me.Database = aDB.Name
        Catch ex As Exception
            Me.Database = ex.Message
        End Try

        Try
            Me.User = aParent.UserName
        Catch ex As Exception
            Me.User = ex.Message
        End Try

        Try
            ' as we are within an assembly including the version as metadata, we take this version.
            Me.Version = My.Application.Info.Version.ToString(4)
        Catch ex As Exception
            Me.Version = ex.Message
        End Try

        Try
            Me.DbVersion = aDB.Properties("AccessVersion").Value.ToString() + "." + aDB.Properties("Build").Value.ToString() + " (" + aDB.Version + ")"
        Catch ex As Exception
            Me.DbVersion = ex.Message
        End Try

        Try
            Dim datNewestQueryDate As System.DateTime
            ' Starts from the OLE Automation base date, so the first later LastUpdated value found
            ' replaces it.
            datNewestQueryDate = System.DateTime.FromOADate(0)

            For Each oQ As Microsoft.Office.Interop.Access.Dao.QueryDef In aDB.QueryDefs
                ' Queries with the "Z_Del_GAXL_" prefix count as well as "GAXL_" ones; the table
                ' loop below checks only "GAXL_".
                If oQ.Name.StartsWith("GAXL_", StringComparison.InvariantCulture) _
                        OrElse oQ.Name.StartsWith("Z_Del_GAXL_", StringComparison.InvariantCulture) Then
                    datNewestQueryDate = NewerDate(datNewestQueryDate, CDate(oQ.Properties("LastUpdated").Value))
                End If
            Next

            For Each oT As Microsoft.Office.Interop.Access.Dao.TableDef In aDB.TableDefs
                If oT.Name.StartsWith("GAXL_", StringComparison.InvariantCulture) Then
                    datNewestQueryDate = NewerDate(datNewestQueryDate, CDate(oT.Properties("LastUpdated").Value))
                End If
            Next

            ' Invariant culture makes the text independent of the machine's regional date
            ' settings.
            Me.QueryDate = datNewestQueryDate.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            Me.QueryDate = ex.Message
        End Try


    End Sub

    ''' <summary>
    ''' Returns the later of the two dates; on a tie it returns the first.
    ''' </summary>
    Private Function NewerDate(ByVal aDate1 As Date, ByVal aDate2 As Date) As Date
        If aDate1 < aDate2 Then
            Return aDate2
        Else
            Return aDate1
        End If
    End Function
End Class
