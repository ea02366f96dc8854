Imports System.Globalization
Imports SAPConsBase
Imports DAO = Microsoft.Office.Interop.Access.Dao

Friend Class CDocumentation
  Inherits CDocuInstance

  Public Sub New()
  End Sub

  ''' <summary>
  ''' Each field has its own Try, so one failing property does not stop the rest; the exception
  ''' message is stored in place of the value.
  ''' </summary>
  Friend Sub Load(ByVal aParent As GAXL, ByVal aWS As DAO.Workspace, ByVal aDB As DAO.Database)
    Try
      Me.Database = aDB.Name
    Catch ex As Exception
      Me.Database = ex.Message
    End Try

    Try
      User = aParent.UserName
    Catch ex As Exception
      User = ex.Message
    End Try

    Try
      ' ToString(4) gives all four version parts, e.g. 1.2.3.4.
      Version = My.Application.Info.Version.ToString(4)
    Catch ex As Exception
      Version = ex.Message
    End Try

    'We cannot obtain the DB-Version via the DAO, but we can via the ADOX, which we do not want to use in the beginning
    Try
      DbVersion = aDB.Properties("AccessVersion").Value.ToString() + "." _
        + aDB.Properties("Build").Value.ToString() + " (" + aDB.Version + ")"
    Catch ex As Exception
      DbVersion = ex.Message
    End Try

    Try
      ' OLE Automation date zero is the starting floor, so any real LastUpdated value is newer.
      Dim QueryDate As DateTime = DateTime.FromOADate(0)
      For Each AQuery As DAO.QueryDef In aDB.QueryDefs
        ' Queries count with either prefix, tables only with GAXL_; the prefix match is
        ' case-sensitive.
        If AQuery.Name.StartsWith("GAXL_", StringComparison.InvariantCulture) OrElse _
          AQuery.Name.StartsWith("Z_Del_GAXL_", StringComparison.InvariantCulture) Then

          QueryDate = NewerDate(QueryDate, CDate(AQuery.Properties("LastUpdated").Value))
        End If
      Next
      For Each ATable As DAO.TableDef In aDB.TableDefs
        If ATable.Name.StartsWith("GAXL_", StringComparison.InvariantCulture) Then
          QueryDate = NewerDate(QueryDate, CDate(ATable.Properties("LastUpdated").Value))
        End If
      Next
      ' Invariant culture keeps the stored text the same whatever the user's locale.
      Me.QueryDate = QueryDate.ToString(CultureInfo.InvariantCulture)
    Catch ex As Exception
      ' The Try-block local is not in scope here, so this assigns the QueryDate property.
      QueryDate = ex.Message
    End Try
  End Sub

  'Create a method here because there is no Max nor Math.Max function for DateTimes...
  Private Function NewerDate(ByVal aDate1 As DateTime, ByVal aDate2 As DateTime) As DateTime
    If (aDate1 < aDate2) Then
      Return aDate2
    Else
      Return aDate1
    End If
  End Function

End Class
