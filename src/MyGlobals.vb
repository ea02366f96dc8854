Imports DAO = Microsoft.Office.Interop.Access.Dao
Imports System.Text.RegularExpressions
Imports System.Threading
Imports SAPConsBase

''' <summary>
''' Holds process-wide state: the profile timers here and, inside several methods, Static caches and
''' regexes that live until the process ends and are shared by every caller.
''' </summary>
Module MyGlobals

#Region "Constants"
    Friend Const UNIT_DEF_CACHE_SIZE As Integer = 32
    Friend Enum FlagCharType
        ''' <summary>
        ''' Characteristic is known loaded and can be used.
        ''' </summary>
        Ok = 0
        ''' <summary>
        ''' Characteristic is unknown or does not exist.
        ''' </summary>
        UnknownChar = 1
        ''' <summary>
        ''' Is an set.
        ''' </summary>
        [Set] = 2
        ''' <summary>
        ''' Requires Authorization on each characteristic.
        ''' </summary>
        Authorization = 3
        ''' <summary>
        ''' Characteristic is a pattern, so expand to a set before using it.
        ''' </summary>
        Pattern = 4
        ''' <summary>
        ''' Characteristic is ignored, since it doesn't make sense for current processing.
        ''' </summary>
        Ignore = 5
    End Enum

    ''' <summary>
    ''' Indicates how to use unknown and AspectMatches.
    ''' </summary>
    ''' <remarks>Two boolean variables could have been used here.</remarks>
    Friend Enum FlagUseMatchesType
        ''' <summary>
        ''' Indicates to ignore the entire segment of the report.
        ''' </summary>
        Ignore_Invalid = -1
        ''' <summary>
        ''' If no AspectMatch exists, can use an unknown characteristic.
        ''' </summary>
        Use_Unknown_NoMatch = 0
        ''' <summary>
        ''' Else use aliased characteristic match.
        ''' </summary>
        Aliased_Matches = 1
        ''' <summary>
        ''' Display only the aliased characteristic.
        ''' </summary>
        Dominant = 2
    End Enum
    ''' <summary>
    ''' Identificaao interna dos perfis de contagem de tempo de execucao do sistema.
    ''' </summary>
    ''' <remarks>
    ''' Chamar os subs: ProfileInit, ProfileStart, ProfileStop e ProfilePrint.
    ''' </remarks>
    Friend Enum Profile
        ''' <summary>
        ''' These values index m_Profiles directly, so each must stay below 70, the number of
        ''' entries ProfileInit creates.
        ''' </summary>
        SetData = 0
        Prepro = 1
        Sets = 2
        Sign = 3
        Build = 4
        [Select] = 5
        Assign = 6
        Reserved07 = 7
        OpenQuery = 8
        GenerateData = 9
        RecordCopy = 10
        Formel = 11
        Result = 12
        Operand = 13
        Reserved41 = 41
        Reserved42 = 42
        Reserved43 = 43
        Reserved44 = 44
        Reserved45 = 45
        Reserved47 = 47
        Reserved48 = 48
        Reserved49 = 49
        Reserved55 = 55
    End Enum
    ''' <summary>
    ''' Internal error code for invalid char.
    ''' </summary>
    ''' <remarks>Be carefull the delphi uses this code.</remarks>
    Friend Const ERR_INVALID_CHAR As Integer = 32766
    Friend Const ERR_INVALID_ASPECT As Integer = 32765
    Friend Const ERR_INVALID_ATTRIBUTE As Integer = 32764
    Friend Const ERR_INVALID_HIERARCHY As Integer = 32763
    Friend Const ERR_NOT_SUMMABLE As Integer = 32761
    Friend Const ERR_INVALID_SET As Integer = 32758
    Friend Const ERR_INVALID_VALUE As Integer = 32757
    Friend Const ERR_INVALID_BINDING As Integer = 32756
    Friend Const ERR_X_HEADER As Integer = 32755
    Friend Const ERR_Y_HEADER As Integer = 32754
    Friend Const ERR_INCONSISTENT_SIGN As Integer = 32752
    Friend Const ERR_NO_KEYFIG As Integer = 32751
    Friend Const ERR_MISSING_UNIT As Integer = 32750

    ''' <summary>
    ''' Error code for an update exception of the text message
    ''' GA81: Update error 32000: Parm 1, Parm 2
    ''' </summary>
    Public Const ERR_UPDATE As Integer = 32000

    Friend Const ID_GENERATE As String = "ZGE"
    Friend Const ID_ERR_GENERATE As String = "ZNG"
    Friend Const ID_DBERROR As String = "ZDB"
    Friend Const ID_UNEXPECTED As String = "ZUE"
    Friend Const ID_UPDATE_ERROR As String = "Z"
    Friend Const ID_INTERNAL_ERROR As String = "ZIE"
    Friend Const ID_DECIMALS As String = "ZDE"
    Friend Const ID_CHECK As String = "ZC"
    Friend Const ID_NOT_WRITTEN As String = "ZNW"

    ''' <summary>
    ''' SAP id of invalid character message.
    ''' Message ZIC is 'Characteristic &2 has an invalid value: &1
    ''' </summary>
    Friend Const ID_ERR_INVALID_CHAR As String = "ZIC"
    Friend Const ID_ERR_INVALID_ASPECT As String = "ZIA"
    Friend Const ID_ERR_INVALID_ATTRIBUTE As String = "ZIT"
    Friend Const ID_ERR_INVALID_HIERARCHY As String = "ZIH"
    Friend Const ID_ERR_NOT_SUMMABLE As String = "ZNS"
    Friend Const ID_ERR_INVALID_SET As String = "ZIM"
    Friend Const ID_ERR_INVALID_VALUE As String = "ZIV"
    Friend Const ID_ERR_INVALID_BINDING As String = "ZIB"
    Friend Const ID_ERR_X_HEADER As String = "ZIX"
    Friend Const ID_ERR_Y_HEADER As String = "ZIY"
    Friend Const ID_ERR_INCONSISTENT_SIGN As String = "ZSA"
    Friend Const ID_ERR_NO_KEYFIG As String = "ZNK"
    Friend Const ID_ERR_MISSING_UNIT As String = "ZMU"
    ''' <summary>
    ''' Char Description for keyFig
    ''' </summary>
    Friend Const CHARKEYFIG As String = "KEYFIG"
    Friend Const CHARITEM As String = "RITEM"

    ''' <summary>
    ''' Dynamic and Explicit share the value -1, so a stored -1 cannot tell them apart, and ToString
    ''' or Select Case treats them as one.
    ''' </summary>
    Friend Enum SetType
        ''' <summary>
        ''' Characteristic uses implicit set.
        '''  ! Must be before None because of stupid IncludeExclude definition.
        ''' </summary>
        Implicit = 1
        ''' <summary>
        ''' Intermediary value, it should never exist in final map.
        ''' </summary>
        None = 0
        ''' <summary>
        ''' Set is dynamic, so shouldn't be cached.
        ''' </summary>
        Dynamic = -1
        ''' <summary>
        ''' Set is explicitly included or explicitly excluded
        ''' </summary>
        Explicit = -1
        ''' <summary>
        ''' Set is static, so can cached.
        ''' </summary>
        Fixed = -2
        Pattern = -3
        ImplicitDynamic = -4
        [Alias] = -100
    End Enum
#End Region
#Region "Declarations"
    ''' <summary>
    ''' The capacity of 70 matches the entries ProfileInit adds. The list is empty until ProfileInit
    ''' runs, so ProfileStart and ProfileStop throw before that.
    ''' </summary>
    Private ReadOnly m_Profiles As New List(Of CProfile)(70)
#End Region
#Region "Methods"
    ''' <summary>
    ''' Efetua a rastreabilidade do record set.
    ''' </summary>
    ''' <param name="aRS">Record set a ser assessado</param>
    Friend Sub TraceRS(ByVal aRS As DAO.Recordset, ByVal aLogger As SAPConsBase.Logging.ILog)
        ' One builder is shared by all calls and cleared before each line.
        Static sb As New System.Text.StringBuilder
        aLogger.Debug("Contents of " & aRS.Name)
        sb.Clear()
        For Each fld As DAO.Field In aRS.Fields
            sb.Append(fld.Name)
            sb.Append("|")
        Next
        aLogger.Debug(sb.ToString)
        ' Reads from the current position to the end and leaves the recordset at EOF. Callers that
        ' need the rows again must reposition it.
        Do Until aRS.EOF
            sb.Clear()
            For Each fld As DAO.Field In aRS.Fields
                sb.Append(If(Convert.IsDBNull(fld.Value), String.Empty, CStr(fld.Value)))
                sb.Append("|")
            Next
            aLogger.Debug(sb.ToString)
            aRS.MoveNext()
        Loop
    End Sub

#Region "Profile"
    Friend Sub ProfileStart(ByVal aIndex As Integer)
        ' Stopwatch.Start on a running timer does nothing. Elapsed time adds up over every
        ' start/stop pair until ProfileInit resets it.
        m_Profiles(aIndex).Timer.Start()
    End Sub
    Friend Sub ProfileStop(ByVal aIndex As Integer)
        m_Profiles(aIndex).Timer.Stop()
    End Sub
    Friend Sub ProfilePrint()
        For Each p As CProfile In m_Profiles
            ' Prints all 70 entries, including unnamed ones and those never started, which show 0
            ' ms.
            GAXL.m_Logger.Info(p.Name & ", " & p.Timer.ElapsedMilliseconds.ToString(System.Globalization.CultureInfo.InvariantCulture) & " [ms]")
        Next
    End Sub
    Friend Sub ProfileInit()
        Dim p As CProfile
        ' The first call builds the list. Later calls only reset the timers, keeping names and
        ' count.
        If m_Profiles.Count = 0 Then
            p = New CProfile With {.Name = "0Get"}
            m_Profiles.Add(p)
            p = New CProfile With {.Name = "Data1Process"}
            m_Profiles.Add(p)
            p = New CProfile With {.Name = "Vector2Expand"}
            m_Profiles.Add(p)
            p = New CProfile With {.Name = "Sets3Get"}
            m_Profiles.Add(p)
            p = New CProfile With {.Name = "sign4Build"}
            m_Profiles.Add(p)
            p = New CProfile With {.Name = "SQL5Exec"}
            m_Profiles.Add(p)
            p = New CProfile With {.Name = "SQL6Assign"}
            m_Profiles.Add(p)
            p = New CProfile With {.Name = "values10Record"}
            m_Profiles.Add(p)
            p = New CProfile With {.Name = "Copy11Formel12Update"}
            m_Profiles.Add(p)
            p = New CProfile With {.Name = "Result13Operand"}
            m_Profiles.Add(p)
            ' Pads the list up to index 69 with unnamed entries, so any Profile value below 70 is
            ' a valid index.
            For i As Integer = m_Profiles.Count To 69
                p = New CProfile
                m_Profiles.Add(p)
            Next
        Else
            For Each prof As CProfile In m_Profiles
                prof.Timer.Reset()
            Next
        End If
    End Sub
    Private Class CProfile
        Public Name As String
        Public ReadOnly Timer As New Stopwatch
    End Class
#End Region
    ''' <summary>
    ''' Replaces all fields and parameters by the specific values.
    ''' </summary>
    ''' <param name="aRS">Record Set</param>
    ''' <param name="aSQL">SQL where clause with parameters [Pname_field]</param>
    ''' <param name="aFixed">Fixed values to be used in the SQL statement.</param>
    ''' <returns>SQL statement with all parameters replace by user values.</returns>
    ''' <remarks>
    ''' SQL parameters are ignored for all values not included in the 'where' clause.
    ''' This makes sense, after all you can have more parameters in the SQL than 
    ''' necessary for a specific update.
    ''' </remarks>
    Friend Function ReplaceParameterSQL(ByVal aRS As DAO.Recordset, ByVal aSQL As String, ByVal aFixed As IEnumerable(Of CharVal)) As String
        If aRS Is Nothing Then Throw New ArgumentNullException("aRS", "Parameter aRS is nothing.")
        If String.IsNullOrEmpty(aSQL) Then Throw New ArgumentException("Parameter aSQL is nothing or empty string.", "aSQL")
        If aFixed Is Nothing Then Throw New ArgumentNullException("aFixed", "Parameter aFixed is nothing.")

        ' Group 1 is the text between "[P" and the next "]", so [PCOMPANY] gives COMPANY. The
        ' regex is created once and kept for the life of the process.
        Static re As New Regex("\[P(?<param_name>[^\]]+)\]")
        Dim where_pos As Integer
        Dim result As String
        ProfileStart(Profile.RecordCopy)
        Try
            ' The first occurrence of "where", in any case, marks where replacement starts.
            ' Placeholders before it stay untouched, and with no "where" the SQL is returned as
            ' given.
            where_pos = aSQL.IndexOf("where", StringComparison.InvariantCultureIgnoreCase)
            If where_pos = -1 Then
                result = aSQL
            Else
                ' The last two arguments allow unlimited replacements and start the scan at
                ' where_pos.
                result = re.Replace(aSQL, _
                                    Function(ByVal mtch As Match) As String
                                        Dim char_id As String
                                        Dim param As CharVal
                                        Dim value As String
                                        char_id = mtch.Groups(1).Value
                                        ' A fixed value wins over the record field.
                                        ' SingleOrDefault throws if two fixed values share the
                                        ' same CharIdAccess.
                                        param = aFixed.SingleOrDefault(Function(ByVal p As CharVal) (String.Compare(p.CharIdAccess, char_id, StringComparison.InvariantCulture) = 0))
                                        If param Is Nothing Then
                                            ' Without a fixed value, the name must be a field of
                                            ' aRS or the lookup throws. A Null field gives an
                                            ' empty string.
                                            value = aRS.Fields(char_id).Value.ToString
                                        Else
                                            value = param.ValueId
                                        End If
                                        ' Wraps the value in double quotes and doubles any inner
                                        ' ones, so O"B becomes "O""B" in the SQL.
                                        Return """" & If(value, String.Empty).Replace("""", """""") & """"
                                    End Function, Int32.MaxValue, where_pos)
            End If
        Finally
            ' Stopping in Finally keeps the timer from running on after a failed lookup.
            ProfileStop(Profile.RecordCopy)
        End Try
        Return result
    End Function
    Friend Function ReplaceParameterSQLAll(ByVal aRS As DAO.Recordset, ByVal aSQL As String) As String
        If aRS Is Nothing Then Throw New ArgumentNullException("aRS", "Parameter aRS is nothing.")
        If String.IsNullOrEmpty(aSQL) Then Throw New ArgumentException("Parameter aSQL is nothing or empty string.", "aSQL")

        Static re As New Regex("\[P(?<param_name>[^\]]+)\]")
        Dim result As String

        ProfileStart(Profile.RecordCopy)
        Try
            ' Unlike ReplaceParameterSQL, every placeholder in the whole statement is replaced,
            ' and every one must name a field of aRS.
            result = re.Replace(aSQL, _
                                Function(ByVal mtch As Match) As String
                                    Dim char_id As String
                                    Dim value As String
                                    char_id = mtch.Groups(1).Value
                                    value = aRS.Fields(char_id).Value.ToString
                                    Return """" & If(value, String.Empty).Replace("""", """""") & """"
                                End Function)
        Finally
            ProfileStop(Profile.RecordCopy)
        End Try

        Return result
    End Function
    Friend Function ReplaceParameterMatrix(ByVal aFixed As IEnumerable(Of CharVal), ByVal aXDim As CharValDimension, _
                                           ByVal aYDim As CharValDimension, ByVal aX As Integer, ByVal aY As Integer, ByVal aSQL As String) As String
        If aFixed Is Nothing Then Throw New ArgumentNullException("aFixed", "Parameter aFixed is nothing.")
        If aXDim Is Nothing Then Throw New ArgumentNullException("aXDim", "Parameter aXDim is nothing.")
        If aYDim Is Nothing Then Throw New ArgumentNullException("aYDim", "Parameter aYDim is nothing.")
        If String.IsNullOrEmpty(aSQL) Then Throw New ArgumentException("Parameter aSQL is nothing or empty string.", "aSQL")

        Static re As New Regex("\[P(?<param_name>[^\]]+)\]")
        Dim whereStartPos As Integer
        Dim result As String
        ProfileStart(Profile.RecordCopy)
        Try
            whereStartPos = aSQL.IndexOf("where", StringComparison.InvariantCultureIgnoreCase)
            If whereStartPos = -1 Then
                result = aSQL
            Else
                ' Uses the same where rule as ReplaceParameterSQL, but fixed values are matched on
                ' CharId, not CharIdAccess.
                result = re.Replace(aSQL, _
                                   Function(ByVal mtch As Match) As String
                                       Dim char_id As String
                                       Dim param As CharVal
                                       Dim value As String = String.Empty
                                       char_id = mtch.Groups(1).Value
                                       ' Method first looks to all fixed parameters. If not found them search 
                                       ' in both dimensions.
                                       param = aFixed.SingleOrDefault(Function(ByVal p As CharVal) String.Compare(p.CharId, char_id, StringComparison.InvariantCulture) = 0)
                                       ' X is searched before Y, so an id present in both
                                       ' dimensions takes the X value.
                                       If param Is Nothing Then
                                           Dim found As Boolean
                                           found = False
                                           ' First search over X dimension
                                           For i As Integer = 0 To aXDim.Count - 1
                                               ' Element 0 of each dimension row carries the
                                               ' characteristic id; element aX holds the value for
                                               ' position aX.
                                               If String.Compare(aXDim(i)(0).CharId, char_id, StringComparison.InvariantCulture) = 0 Then
                                                   value = aXDim(i)(aX).ValueId
                                                   found = True
                                                   Exit For
                                               End If
                                           Next
                                           If Not found Then
                                               ' Then search over Y dimension 
                                               For i As Integer = 0 To aYDim.Count - 1
                                                   If String.Compare(aYDim(i)(0).CharId, char_id, StringComparison.InvariantCulture) = 0 Then
                                                       value = aYDim(i)(aY).ValueId
                                                       found = True
                                                       Exit For
                                                   End If
                                               Next
                                               If Not found Then
                                                   ' A placeholder found neither in aFixed nor in
                                                   ' either dimension aborts the whole replacement with
                                                   ' this exception.
                                                   Throw New CSAPConsAccessException With {.ErrorCode = ERR_UPDATE, .MessageID = ID_ERR_MISSING_UNIT, .Parameter = char_id} ' GA81: Update error 32000: &2 &2
                                               End If
                                           End If
                                       Else
                                           value = param.ValueId
                                       End If
                                       Return """" & If(value, String.Empty).Replace("""", """""") & """"
                                   End Function, _
                                   Int32.MaxValue, _
                                   whereStartPos)
            End If
        Finally
            ProfileStop(Profile.RecordCopy)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Replaces all parameters in the query definition by the respective field values.
    ''' </summary>
    ''' <param name="aQuery">A parametrized query definition.</param>
    ''' <param name="aRS">A recordset correct positioned.</param>
    Friend Sub ReplaceParameterQuery(ByVal aQuery As DAO.QueryDef, ByVal aRS As DAO.Recordset)
        If aQuery Is Nothing Then Throw New ArgumentNullException("aQuery", "Parameter aQuery is nothing.")
        If aRS Is Nothing Then Throw New ArgumentNullException("aRS", "Parameter aRS is nothing.")

        ProfileStart(Profile.RecordCopy)
        Try
            For Each p As DAO.Parameter In aQuery.Parameters
                ' Clearing first keeps a parameter with no matching field from carrying over the
                ' value set for an earlier record.
                p.Value = Nothing
            Next
            For Each p As DAO.Parameter In aQuery.Parameters
                For Each f As DAO.Field In aRS.Fields
                    Dim plainName As String
                    Dim bracketName As String
                    plainName = "P" & f.Name
                    bracketName = "[P" & f.Name & "]"
                    ' A parameter matches field F when it is named PF or [PF], case-sensitive. The
                    ' first matching field wins.
                    If String.Compare(plainName, p.Name, StringComparison.InvariantCulture) = 0 OrElse _
                       String.Compare(bracketName, p.Name, StringComparison.InvariantCulture) = 0 Then
                        p.Value = f.Value
                        Exit For
                    End If
                Next
            Next
        Finally
            ProfileStop(Profile.RecordCopy)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the query
    ''' </summary>
    ''' <param name="aQuery">query id or sql</param>
    ''' <param name="aDB">Access Data Base</param>
    ''' <returns>Query Definition is found, otherwise Nothing</returns>
    ''' <remarks>First tries to find the query in the GAXL_QUERIES table. If not found there, the query
    ''' definition named by the aQuery parameter is used.</remarks>
    Friend Function OpenQuery(ByVal aQuery As String, ByVal aDB As DAO.Database) As DAO.QueryDef
        If String.IsNullOrEmpty(aQuery) Then Throw New ArgumentException("Parameter aQuery is nothing or empty string.", "aQuery")
        If aDB Is Nothing Then Throw New ArgumentNullException("aDB", "Parameter aDB is nothing")

        ' Flag that indicates that the queries table was already opened.
        Static queryTableIsOpen As Boolean = False
        ' If the queries table could not be opened, the query definitions are used instead.
        Static useQueryDefs As Boolean
        ' Table to access queries stored in table GAXL_QUERIES.
        Static queryTable As DAO.Recordset = Nothing
        OpenQuery = Nothing
        Try
            ' The table is opened once and kept in Static variables. Later calls search the
            ' recordset opened on the first call's database, whatever aDB they pass.
            If Not queryTableIsOpen Then
                queryTable = aDB.OpenRecordset("GAXL_QUERIES", DAO.RecordsetTypeEnum.dbOpenDynaset)
                ' If OpenRecordset returned Nothing, lookups go straight to QueryDefs.
                useQueryDefs = queryTable Is Nothing
                ' This is set only after a successful open, so if OpenRecordset throws, the next
                ' call tries again.
                queryTableIsOpen = True
            End If
            If useQueryDefs Then
                OpenQuery = aDB.QueryDefs(aQuery)
            Else
                Try
                    queryTable.FindFirst("ID = """ & aQuery.Replace("""", """""") & """")
                Catch e As System.Runtime.InteropServices.COMException
                    ' Only this COM error code reopens the table and repeats the search once.
                    ' Other COM errors go to the handler below.
                    If e.ErrorCode = -2146824868 Then
                        queryTable = aDB.OpenRecordset("GAXL_QUERIES", DAO.RecordsetTypeEnum.dbOpenDynaset)
                        queryTable.FindFirst("ID = """ & aQuery.Replace("""", """""") & """")
                    Else
                        Throw
                    End If
                End Try
                If queryTable.NoMatch Then
                    ' Falls back to a stored QueryDef of the same name. It is checked first so
                    ' that a missing name yields Nothing.
                    If ContainsQueryDef(aDB, aQuery) Then
                        OpenQuery = aDB.QueryDefs(aQuery)
                    End If
                Else
                    If GAXL.m_Logger.IsDebugEnabled Then GAXL.m_Logger.Debug("OpenQuery, " & aQuery & ", " & GetString(queryTable.Fields("documentation")))
                    ' An empty name makes a temporary QueryDef that is not added to QueryDefs. Its
                    ' SQL comes from the table row.
                    OpenQuery = aDB.CreateQueryDef(String.Empty, GetString(queryTable.Fields("sql")))
                End If
            End If
        Catch e As System.Exception
            ' Any failure is logged and Nothing is returned, so callers must test the result.
            If GAXL.m_Logger.IsErrorEnabled Then GAXL.m_Logger.Error("Exception in method OpenQuery", e)
            ' Se nao achar a QueryDef retorna nothing
        End Try
    End Function
    ''' <summary>
    ''' Checks if the trimmed string contains only digits.
    ''' </summary>
    ''' <param name="aValue">Input string.</param>
    ''' <returns>True if all characters of the trimmed input are digits.</returns>
    Friend Function IsNumeric(ByVal aValue As String) As Boolean
        ' Null or empty throws. A blank-only string, however, trims to empty and returns True
        ' because the loop never runs.
        If String.IsNullOrEmpty(aValue) Then Throw New ArgumentNullException("Parameter aValue is Null or Empty.")

        Dim value() As Char
        IsNumeric = True
        value = aValue.Trim.ToCharArray
        For i As Integer = 0 To value.Length - 1
            ' Char.IsDigit also accepts Unicode decimal digits beyond 0-9. Signs, separators and
            ' inner blanks give False, as with "12.5" or "-3".
            If Not Char.IsDigit(value(i)) Then
                IsNumeric = False
                Exit For
            End If
        Next
    End Function
    ''' <summary>
    ''' Normalize the input segment components, calling the conversion exit of the charcteristic dictionary.
    ''' </summary>
    ''' <param name="aValue">Value to be converted</param>
    ''' <param name="aCharId">characteristic name</param>
    ''' <returns>normalized output</returns>
    ''' <remarks>Need characteristic's definition</remarks>
    Friend Function NormalizeInput(ByVal aParent As GAXL, ByVal aValue As String, ByVal aCharId As String) As String
        If aParent Is Nothing Then
            Throw New ArgumentNullException("aParent", "Parameter aParent is nothing.")
        End If

        Dim def As CAspectDefinition.CCharDefinitionAccess
        Dim result As String = aValue
        Dim matrix As DAO.Recordset = Nothing
        Static coded As String(,)
        ' "@@" is treated as an empty value.
        If String.Compare(result, "@@", StringComparison.InvariantCulture) = 0 Then
            result = String.Empty
        End If
        If String.IsNullOrEmpty(result) Then
            Return String.Empty
        ElseIf String.IsNullOrEmpty(aCharId) Then
            ' Without a characteristic the value comes back as given, neither trimmed nor
            ' upper-cased.
            Return result
        End If
        def = aParent.CAspectDefinition.GetAspectDefinition(aCharId, False)
        Select Case def.AlphaExit
            Case "A"c
                If IsNumeric(result) Then
                    Dim len As Integer = def.Length
                    ' Numeric values are left-padded with zeros to the definition length, so "42"
                    ' with length 10 gives "0000000042". Longer values are not cut, and this path
                    ' skips the upper-casing below.
                    Return result.Trim.PadLeft(len, "0"c)
                End If
            Case "L"c
                Try
                    ' GAXL_ISOLA is loaded once into a Static array kept for the process, so later
                    ' table changes are not seen. NormalizeOutExit keeps a separate copy.
                    If coded Is Nothing Then
                        matrix = aParent.Database.OpenRecordset("GAXL_ISOLA")
                        ' RecordCount + 1 rows are allocated. Rows left unfilled stay Nothing and
                        ' never match a non-empty value.
                        ReDim coded(0 To matrix.RecordCount, 0 To 1)
                        While Not matrix.EOF
                            coded(matrix.AbsolutePosition, 0) = GetString(matrix.Fields(0))
                            coded(matrix.AbsolutePosition, 1) = GetString(matrix.Fields(1))
                            matrix.MoveNext()
                        End While
                    End If
                    For i As Integer = 0 To coded.GetLength(0) - 1
                        ' Input direction: column 1 is matched and column 0 is returned, the
                        ' reverse of NormalizeOutExit. The match is case-sensitive on the
                        ' untrimmed value, and with no match the value passes on unchanged.
                        If String.Compare(coded(i, 1), result, StringComparison.InvariantCulture) = 0 Then
                            result = coded(i, 0)
                            Exit For
                        End If
                    Next
                Catch e As System.Exception
                    ' Failures are logged and the value continues unconverted.
                    If GAXL.m_Logger.IsErrorEnabled Then GAXL.m_Logger.Error("Exception in method NormalizeInput.", e)
                Finally
                    If matrix IsNot Nothing Then matrix.Close()
                End Try
            Case Else
                ' Nao faz conversao de valor.
        End Select

        ' Converted and unconverted values alike end trimmed and upper-cased.
        Return result.Trim.ToUpperInvariant
    End Function
    ''' <summary>
    ''' Normalize the output segment components, calling the conversion exit of the charcteristic dictionary.
    ''' </summary>
    ''' <param name="aValueId">Value to be converted</param>
    ''' <param name="aCharId">characteristic name</param>
    ''' <returns>normalized output</returns>
    Friend Function NormalizeOutput(ByVal aParent As GAXL, ByVal aValueId As String, ByVal aCharId As String, ByVal aSize As Integer?) As String
        If aParent Is Nothing Then Throw New ArgumentNullException("aParent", "Parameter aParent is nothing.")

        Dim result As String = aValueId
        Dim def As CAspectDefinition.CCharDefinitionAccess
        If String.IsNullOrEmpty(result) Then
            Return String.Empty
        ElseIf String.IsNullOrEmpty(aCharId) Then
            Return result
        End If

        def = aParent.CAspectDefinition.GetAspectDefinition(aCharId, False)
        ' A blank AlphaExit means there is no conversion exit.
        If Not Char.IsWhiteSpace(def.AlphaExit) Then
            result = NormalizeOutExit(aParent, result, def.AlphaExit)
        End If
        ' Truncation happens before Trim, so leading blanks count toward aSize. For example,
        ' "ABCDEF" with size 4 gives "ABCD". A negative or missing size keeps the full length.
        If aSize.HasValue AndAlso aSize.Value >= 0 AndAlso result.Length > aSize.Value Then
            result = result.Substring(0, aSize.Value)
        End If
        Return result.Trim.ToUpperInvariant
    End Function
    Friend Function NormalizeOutExit(ByVal aParent As GAXL, ByVal aValue As String, ByVal aConvert As Char) As String
        If aParent Is Nothing Then Throw New ArgumentNullException("aParent", "Parameter aParent is nothing.")

        Dim result As String = aValue
        Static coded As String(,)
        Select Case aConvert
            Case "A"c
                If IsNumeric(result) Then
                    ' Strips leading zeros, so "0000000042" gives "42" and "0000" gives an empty
                    ' string.
                    result = result.TrimStart("0"c)
                End If
            Case "L"c
                Dim matrix As DAO.Recordset = Nothing
                Dim index As Integer
                ' The table is loaded once into a Static array for the process, separate from the
                ' copy in NormalizeInput. Load errors are logged and the value is kept.
                If coded Is Nothing Then
                    Try
                        matrix = aParent.Database.OpenRecordset("GAXL_ISOLA")
                        If matrix IsNot Nothing Then
                            ReDim coded(0 To matrix.RecordCount, 0 To 1)
                            index = 0
                            While Not matrix.EOF
                                coded(index, 0) = GetString(matrix.Fields(0))
                                coded(index, 1) = GetString(matrix.Fields(1))
                                index += 1
                                matrix.MoveNext()
                            End While
                        End If
                    Catch e As System.Exception
                        If GAXL.m_Logger.IsErrorEnabled Then GAXL.m_Logger.Error("Exception in method NormalizeOutExit.", e)
                    Finally
                        If matrix IsNot Nothing Then matrix.Close()
                    End Try
                End If
                If coded IsNot Nothing Then
                    For index = 0 To coded.GetLength(0) - 1
                        ' Output direction: column 0 is matched and column 1 is returned. With no
                        ' match the value is kept.
                        If String.Compare(coded(index, 0), result, StringComparison.InvariantCulture) = 0 Then
                            result = coded(index, 1)
                            Exit For
                        End If
                    Next
                End If
            Case Else
                ' Nao faz conversao de valor
        End Select
        Return result
    End Function
    Friend Function NormalizeText(ByVal aText As String) As String
        If String.IsNullOrEmpty(aText) Then
            Return String.Empty
        Else
            Return aText.Trim()
        End If
    End Function
    ''' <summary>
    ''' Null or empty gives an empty string, never Nothing. Ids are also upper-cased with invariant
    ''' rules.
    ''' </summary>
    Friend Function NormalizeID(ByVal aID As String) As String
        If String.IsNullOrEmpty(aID) Then
            Return String.Empty
        End If
        Return aID.Trim.ToUpperInvariant()
    End Function
    ''' <summary>
    ''' Copia os valores dos campos com mesmo nome de aRS_src para aRS_tgt
    ''' </summary>
    ''' <param name="aRS_tgt">Destino da copia</param>
    ''' <param name="aRS_src">Origem da copia</param>
    Friend Sub RecordCopy(ByVal aRS_tgt As DAO.Recordset, ByVal aRS_src As DAO.Recordset)
        ProfileStart(Profile.RecordCopy)
        Try
            For Each f1 As DAO.Field In aRS_src.Fields
                ' Every source field name must exist in the target, or the lookup throws. The target
                ' must already be in Edit or AddNew mode.
                aRS_tgt.Fields(f1.Name).Value = f1.Value
            Next
        Finally
            ProfileStop(Profile.RecordCopy)
        End Try
    End Sub
    ''' <summary>
    ''' Processa a string das mensagens da T3RFC
    ''' </summary>
    ''' <param name="aRS">Record set com os campos disponiveis para processamento</param>
    ''' <param name="aStr">String com parametros a serem substituidos(caracteres '&n')</param>
    ''' <returns>String com as mensagens a serem logadas, os parametros devem ser apresentados
    ''' com uma substituicao</returns>
    ''' <remarks>Melhor uso: m_Logger.Debug(R3Message(aRS, value))
    ''' </remarks>
    Friend Function R3Message(ByVal aRS As DAO.Recordset, ByVal aStr As String) As String
        Dim evaluator As New R3MessageMatchEvaluator(aRS)
        ' Each token is & plus one digit, so "&12" replaces "&1" and leaves "2" behind.
        Return Regex.Replace(aStr, "&\d{1}", New MatchEvaluator(AddressOf evaluator.MatchEvaluator))
    End Function
    Private Class R3MessageMatchEvaluator
        Private ReadOnly m_RS As DAO.Recordset
        Public Sub New(ByVal aRS As DAO.Recordset)
            m_RS = aRS
        End Sub
        Public Function MatchEvaluator(ByVal aMatch As Match) As String
            Dim param As Integer
            Try
                ' The digit is a zero-based field index, so &0 is the first field. "&1 invalid"
                ' with field 1 holding X gives "'X' invalid".
                param = CInt(aMatch.ToString.Substring(1))
                ' The value is wrapped in single quotes without escaping. A Null field gives ''.
                Return "'" & m_RS.Fields(param).Value.ToString & "'"
            Catch e As System.Exception
                If GAXL.m_Logger.IsErrorEnabled Then GAXL.m_Logger.Error("Method R3Message: cannot replace parameter '" & aMatch.ToString & "' due to exception.", e)
            End Try
            ' On any failure the token is left as it was, so a bad index shows up as a literal &n.
            Return aMatch.ToString
        End Function
    End Class
    ''' <summary>
    ''' Checks if the string contains pattern characters
    ''' </summary>
    ''' <param name="aStr">String to be checked.</param>
    ''' <returns>True if string contains patters characters.</returns>
    Friend Function IsPattern(ByVal aStr As String) As Boolean
        If String.IsNullOrEmpty(aStr) Then Return False
        ' These are the Access LIKE wildcards: * matches any run, ? one character, # one digit,
        ' and [ opens a character list.
        Static pattern_chars As Char() = New Char() {"*"c, "["c, "?"c, "#"c}
        Return Not aStr.IndexOfAny(pattern_chars) = -1
    End Function
    ''' <summary>
    ''' Makes sure that exist at least one vector of type aUsage in aVectors. Otherwise transform a 
    ''' None direction vector into a header.
    ''' </summary>
    ''' <param name="aVectors">CVector IEnumerable</param>
    Friend Sub EnsureThatHeaderExists(ByVal aVectors As IEnumerable(Of CVector), ByVal aUsage As DirectionType)
        If aVectors Is Nothing Then Throw New ArgumentNullException("aVectors", "Parameter aVectors is nothing")
        ' Only the first None vector is changed, in place. If there is no None vector, nothing
        ' happens and no vector of aUsage exists afterwards.
        If Not aVectors.Any(Function(ByVal p As CVector) p.Direction = aUsage) Then
            Dim h As CVector = aVectors.FirstOrDefault(Function(ByVal p As CVector) p.Direction = DirectionType.None)
            If h IsNot Nothing Then
                h.Direction = aUsage
            End If
        End If
    End Sub
#Region "QueyDataObject"
#Region "Boolean"
    Friend Function IsDBNull(ByVal aField As DAO.Field) As Boolean
        Return Convert.IsDBNull(aField.Value)
    End Function
    Friend Function GetBoolean(ByVal aField As DAO.Field) As Boolean
        ' Each getter requires the exact DAO type and throws InvalidCastException otherwise.
        ' Getters with a non-nullable result also throw on Null.
        If aField.Type <> DAO.DataTypeEnum.dbBoolean Then Throw New InvalidCastException("Type is " & CType(aField.Type, DAO.DataTypeEnum).ToString)
        If Convert.IsDBNull(aField.Value) Then Throw New InvalidCastException("Type " & CType(aField.Type, DAO.DataTypeEnum).ToString & " cannot be nothing.")
        Return CBool(aField.Value)
    End Function
    Friend Sub SetBoolean(ByVal aField As DAO.Field, ByVal aValue As Boolean?)
        If aField.Type <> DAO.DataTypeEnum.dbBoolean Then Throw New InvalidCastException("Type is " & CType(aField.Type, DAO.DataTypeEnum).ToString)
        If aValue IsNot Nothing Then
            aField.Value = aValue.Value
        Else
            ' Nothing is written to the field as Null.
            aField.Value = DBNull.Value
        End If
    End Sub
#End Region
#Region "Char"
    Friend Function GetChar(ByVal aField As DAO.Field) As Char
        If aField.Type <> DAO.DataTypeEnum.dbChar Then Throw New InvalidCastException("Type is " & CType(aField.Type, DAO.DataTypeEnum).ToString)
        If Convert.IsDBNull(aField.Value) Then Throw New InvalidCastException("Type " & CType(aField.Type, DAO.DataTypeEnum).ToString & " cannot be nothing.")
        ' CChar keeps only the first character of the stored text.
        Return CChar(aField.Value)
    End Function
    Friend Sub SetChar(ByVal aField As DAO.Field, ByVal aValue As Char?)
        If aField.Type <> DAO.DataTypeEnum.dbChar Then Throw New InvalidCastException("Type is " & CType(aField.Type, DAO.DataTypeEnum).ToString)
        If aValue IsNot Nothing Then
            aField.Value = aValue.Value
        Else
            aField.Value = DBNull.Value
        End If
    End Sub
#End Region
#Region "Decimal"
    Friend Function GetDecimal(ByVal aField As DAO.Field) As Decimal
        If aField.Type <> DAO.DataTypeEnum.dbDecimal Then Throw New InvalidCastException("Type is " & CType(aField.Type, DAO.DataTypeEnum).ToString)
        If Convert.IsDBNull(aField.Value) Then Throw New InvalidCastException("Type " & CType(aField.Type, DAO.DataTypeEnum).ToString & " cannot be nothing.")
        Return CDec(aField.Value)
    End Function
    Friend Sub SetDecimal(ByVal aField As DAO.Field, ByVal aValue As Decimal?)
        If aField.Type <> DAO.DataTypeEnum.dbDecimal Then Throw New InvalidCastException("Type is " & CType(aField.Type, DAO.DataTypeEnum).ToString)
        If aValue IsNot Nothing Then
            aField.Value = aValue.Value
        Else
            aField.Value = DBNull.Value
        End If
    End Sub
#End Region
#Region "Integer"
    ' 8 Bits
    Friend Function GetByte(ByVal aField As DAO.Field) As Byte
        If aField.Type <> DAO.DataTypeEnum.dbByte Then Throw New InvalidCastException("Type is " & CType(aField.Type, DAO.DataTypeEnum).ToString)
        If Convert.IsDBNull(aField.Value) Then Throw New InvalidCastException("Type " & CType(aField.Type, DAO.DataTypeEnum).ToString & " cannot be nothing.")
        Return CByte(aField.Value)
    End Function
    Friend Sub SetByte(ByVal aField As DAO.Field, ByVal aValue As Byte?)
        If aField.Type <> DAO.DataTypeEnum.dbByte Then Throw New InvalidCastException("Type is " & CType(aField.Type, DAO.DataTypeEnum).ToString)
        If aValue IsNot Nothing Then
            aField.Value = aValue.Value
        Else
            aField.Value = DBNull.Value
        End If
    End Sub
    '16 Bits
    Friend Function GetInt32(ByVal aField As DAO.Field) As Integer
        If aField.Type <> DAO.DataTypeEnum.dbInteger Then Throw New InvalidCastException("Type is " & CType(aField.Type, DAO.DataTypeEnum).ToString)
        If Convert.IsDBNull(aField.Value) Then Throw New InvalidCastException("Type " & CType(aField.Type, DAO.DataTypeEnum).ToString & " cannot be nothing.")
        Return CInt(aField.Value)
    End Function
    Friend Sub SetInt32(ByVal aField As DAO.Field, ByVal aValue As Integer?)
        If aField.Type <> DAO.DataTypeEnum.dbInteger Then Throw New InvalidCastException("Type is " & CType(aField.Type, DAO.DataTypeEnum).ToString)
        If aValue IsNot Nothing Then
            ' The field holds 16 bits, so values outside -32768 to 32767 cannot be stored.
            aField.Value = aValue.Value
        Else
            aField.Value = DBNull.Value
        End If
    End Sub
    ' 32 Bits
    Friend Function GetInt64(ByVal aField As DAO.Field) As Long
        If aField.Type <> DAO.DataTypeEnum.dbLong Then Throw New InvalidCastException("Type is " & CType(aField.Type, DAO.DataTypeEnum).ToString)
        If Convert.IsDBNull(aField.Value) Then Throw New InvalidCastException("Type " & CType(aField.Type, DAO.DataTypeEnum).ToString & " cannot be nothing.")
        Return CLng(aField.Value)
    End Function
    Friend Function GetInt(ByVal aField As DAO.Field) As Long
        ' Accepts both integer widths and widens to Long.
        If (aField.Type <> DAO.DataTypeEnum.dbLong) AndAlso (aField.Type <> DAO.DataTypeEnum.dbInteger) Then Throw New InvalidCastException("Type is " & CType(aField.Type, DAO.DataTypeEnum).ToString)
        If Convert.IsDBNull(aField.Value) Then Throw New InvalidCastException("Type " & CType(aField.Type, DAO.DataTypeEnum).ToString & " cannot be nothing.")
        Return CLng(aField.Value)
    End Function
    Friend Sub SetInt64(ByVal aField As DAO.Field, ByVal aValue As Int64?)
        If aField.Type <> DAO.DataTypeEnum.dbLong Then Throw New InvalidCastException("Type is " & CType(aField.Type, DAO.DataTypeEnum).ToString)
        If aValue IsNot Nothing Then
            aField.Value = aValue.Value
        Else
            aField.Value = DBNull.Value
        End If
    End Sub
#End Region
#Region "Float"
    Friend Function GetDouble(ByVal aField As DAO.Field) As Double
        If aField.Type <> DAO.DataTypeEnum.dbDouble Then Throw New InvalidCastException("Type is " & CType(aField.Type, DAO.DataTypeEnum).ToString)
        If Convert.IsDBNull(aField.Value) Then Throw New InvalidCastException("Type " & CType(aField.Type, DAO.DataTypeEnum).ToString & " cannot be nothing.")
        Return CDbl(aField.Value)
    End Function
    Friend Function GetDoubleNullable(ByVal aField As DAO.Field) As Double?
        If aField.Type <> DAO.DataTypeEnum.dbDouble Then Throw New InvalidCastException("Type is " & CType(aField.Type, DAO.DataTypeEnum).ToString)
        If Convert.IsDBNull(aField.Value) Then
            ' Null comes back as Nothing instead of throwing.
            Return Nothing
        Else
            Return CDbl(aField.Value)
        End If
    End Function
    Friend Sub SetDouble(ByVal aField As DAO.Field, ByVal aValue As Double?)
        If aField.Type <> DAO.DataTypeEnum.dbDouble Then Throw New InvalidCastException("Type is " & CType(aField.Type, DAO.DataTypeEnum).ToString)
        If aValue IsNot Nothing Then
            aField.Value = aValue.Value
        Else
            aField.Value = DBNull.Value
        End If
    End Sub
    Friend Function GetFloat(ByVal aField As DAO.Field) As Single
        If aField.Type <> DAO.DataTypeEnum.dbFloat Then Throw New InvalidCastException("Type is " & CType(aField.Type, DAO.DataTypeEnum).ToString)
        If Convert.IsDBNull(aField.Value) Then Throw New InvalidCastException("Type " & CType(aField.Type, DAO.DataTypeEnum).ToString & " cannot be nothing.")
        Return CSng(aField.Value)
    End Function
    Friend Sub SetFloat(ByVal aField As DAO.Field, ByVal aValue As Single?)
        If Not aField.Type = DAO.DataTypeEnum.dbFloat Then Throw New InvalidCastException("Type is " & CType(aField.Type, DAO.DataTypeEnum).ToString)
        If aValue IsNot Nothing Then
            aField.Value = aValue.Value
        Else
            aField.Value = DBNull.Value
        End If
    End Sub
#End Region
#Region "String"
    Friend Function GetString(ByVal aField As DAO.Field) As String
        If (aField.Type <> DAO.DataTypeEnum.dbText AndAlso aField.Type <> DAO.DataTypeEnum.dbMemo) Then
            Throw New InvalidCastException("Type is " & CType(aField.Type, DAO.DataTypeEnum).ToString)
        End If
        ' Null reads as an empty string, so Null and "" cannot be told apart here.
        If Convert.IsDBNull(aField.Value) Then
            Return String.Empty
        Else
            Return DirectCast(aField.Value, String)
        End If
    End Function
    Friend Sub SetString(ByVal aField As DAO.Field, ByVal aValue As String)
        ' Only dbText is accepted, although GetString also reads dbMemo fields.
        If aField.Type <> DAO.DataTypeEnum.dbText Then Throw New InvalidCastException("Type is " & CType(aField.Type, DAO.DataTypeEnum).ToString)
        If aValue IsNot Nothing Then
            aField.Value = aValue
        Else
            aField.Value = DBNull.Value
        End If
    End Sub
#End Region
#End Region
#Region "Find"
    Friend Function ContainsField(ByVal aRs As DAO.Recordset, ByVal aColumnName As String) As Boolean
        ContainsField = False
        For Each f As DAO.Field In aRs.Fields
            ' Case-sensitive comparison over a linear scan of all fields.
            If String.Compare(f.Name, aColumnName, StringComparison.InvariantCulture) = 0 Then
                ContainsField = True
                Exit For
            End If
        Next
    End Function
    Friend Function ContainsQueryDef(ByVal aDB As DAO.Database, ByVal aQueryDefName As String) As Boolean
        ContainsQueryDef = False
        For Each qd As DAO.QueryDef In aDB.QueryDefs
            ' Case-sensitive comparison over a linear scan of all stored queries.
            If String.Compare(qd.Name, aQueryDefName, StringComparison.InvariantCulture) = 0 Then
                ContainsQueryDef = True
                Exit For
            End If
        Next
    End Function
#End Region
#End Region
#Region "Classes"
    Friend Class FieldTranslation
        Public R3Id As String
        Public Access As String
    End Class
    Friend Class CharAlias
        Public CharId As String
        Public TypeId As String
        Public NewId As String
        Public NewType As String
    End Class
    ''' <summary>
    ''' Char, UOM, SQL, ChangesOn defined for a keyFig
    ''' </summary>
    Friend Class KeyFig
        ''' <summary>
        ''' keyfig's char id
        ''' </summary>
        Public CharId As String
        ''' <summary>
        ''' keyfig's unit.
        ''' </summary>
        Public Unit As String
        ''' <summary>
        ''' keyfig's SQL statement.
        ''' </summary>
        Public SQLStatement As String
        ''' <summary>
        ''' keyfig chares that changes on this keyfig.
        ''' </summary>
        Public ChangesOn As String
    End Class
    Friend Class UnitDef
        ''' <summary>
        ''' Key figure that depends on the unit.
        ''' </summary>
        Public KeyFig As String
        ''' <summary>
        ''' Trimmed and upper characteristics ids that defines the unit value.
        ''' </summary>
        Public Dependencies As String
        ''' <summary>
        ''' Calculate value 
        ''' </summary>
        Public Value As String
        Public IsUsed As Boolean
    End Class
#End Region
End Module
