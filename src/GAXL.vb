Imports System.Configuration
Imports SAPConsBase
Imports SAPConsBase.Logging
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports SAPConsBase.Configuration


''' <summary>
''' Connects the SAPCons connector interface to a Microsoft Access database through DAO. Logon opens
''' a Jet workspace and the database, checks the application user against the user table, and loads
''' the metadata into the fields: the aspect, characteristic definitions, program texts,
''' dependencies, aliases, field translations and key figures. The interface query methods validate
''' their input or forward to loader objects such as CCharValues, CGetData and CSetData, which
''' receive this instance and the open Database and expose their outcome through Result. The Friend
''' helpers provide validation, field-name translation, SQL building, unit and decimal lookup, query
''' parameter binding and error-message formatting. Most methods depend on a successful Logon, and
''' Quit closes the connection so that a later Logon can rebuild it.
''' </summary>
Public Class GAXL
    Implements ISAPConsConnector

#Region " Declarations "

    ''' <summary>
    ''' Constant used to identify the SAPCons logger
    ''' </summary>
    ''' <remarks>The value must match the value used in the config file</remarks>
    Public Const ACCESS_LOGGER_NAME As String = "ACCESS_LOGGER"

    ''' <summary>
    ''' Shared by every instance of the class, and Friend so that other classes in this assembly can
    ''' write to the same logger.
    ''' </summary>
    Friend Shared ReadOnly m_Logger As ILog = CLogManager.GetLogger(ACCESS_LOGGER_NAME)

    ''' <summary>
    ''' Read once when the type is initialised, so changing the log level at run time does not turn
    ''' the debug traces in this class on or off.
    ''' </summary>
    Private Shared ReadOnly m_IsDebugEnabled As Boolean = m_Logger.IsDebugEnabled

    ''' <summary>
    ''' Aspect instance for the logical aspect provided by the BW database
    ''' </summary>
    Private ReadOnly m_AspDefs As New CAspects

    ''' <summary>
    ''' Program texts loaded from the database at logon; GetProgramText, R3Message and ProcessError
    ''' read message templates from this cache.
    ''' </summary>
    Private ReadOnly m_ProgramTexts As New CCacheTexts

    ''' <summary>
    ''' Holds the available characteristics of the current logical aspect
    ''' </summary>
    Private ReadOnly m_CharDefs As New CAspectDefinition

    ''' <summary>
    ''' Holds key figures and their properties
    ''' </summary>
    Private ReadOnly m_KeyDefs As New List(Of MyGlobals.KeyFig)

    ''' <summary>
    ''' Holds translation from variable field names to typed and text field names
    ''' </summary>
    Private ReadOnly m_FieldTrans As New List(Of MyGlobals.FieldTranslation)
    ''' <summary>
    ''' Alias rows from GAXL_ALIAS, rebuilt at each logon and searched by GetAliases in table order,
    ''' so the first matching row wins.
    ''' </summary>
    Private ReadOnly m_Aliases As New List(Of MyGlobals.CharAlias)

    ''' <summary>
    ''' Holds documentation on dependent characteristics
    ''' </summary>
    Private ReadOnly m_DependentChar As New CDependentChar

    ''' <summary>
    ''' Holds characteristics, values and texts
    ''' </summary>
    Private ReadOnly m_CharValues As New CCharValues

    ''' <summary>
    ''' Holds sets of hierarchies and characteristic values with values
    ''' </summary>
    Private ReadOnly m_CharSets As New CCharSets

    ''' <summary>
    ''' Holds characteristics, hierarchies, values and texts
    ''' </summary>
    Private ReadOnly m_CharHier As New CCharHier

    ''' <summary>
    ''' Holds characteristics and their attributes
    ''' </summary>
    Private ReadOnly m_CharAttributes As New CCharAttributes

    ''' <summary>
    ''' Holds values for set of characteristic values
    ''' </summary>
    Private ReadOnly m_SetValues As New CSetValues

    ''' <summary>
    ''' Loader for hierarchy values; like the other loader fields, it keeps only the result of its
    ''' most recent Load call.
    ''' </summary>
    Private ReadOnly m_HierarchyValues As New CHierValues

    ''' <summary>
    ''' Loader for a single attribute value, reloaded on every AttributeValue call.
    ''' </summary>
    Private ReadOnly m_AttributeValue As New CAttributeValue

    ''' <summary>
    ''' The data reader, data writer and updateability checker are created in the constructor with a
    ''' reference to this instance, and being ReadOnly they are never replaced afterwards.
    ''' </summary>
    Private ReadOnly m_GetData As CGetData

    Private ReadOnly m_SetData As CSetData

    Private ReadOnly m_Updateable As CUpdateable

    ''' <summary>
    ''' Open DAO database. It is Nothing before Logon, after Quit and after a failed user check in
    ''' OpenDatabase, and it is passed to each loader on every call.
    ''' </summary>
    Private m_Database As Microsoft.Office.Interop.Access.Dao.Database

    ''' <summary>
    ''' Jet workspace that the database is opened in; BeginTrans, CommitTrans and Rollback below run
    ''' their transactions on it.
    ''' </summary>
    Private m_Workspace As Workspace

    ''' <summary>
    ''' Application user name taken from the logon data; AddStdParameter binds it to the [PUSER]
    ''' query parameter.
    ''' </summary>
    Private m_UserName As String

    ''' <summary>
    ''' Documentation is built lazily by Documentation and reset by Logon, so each new connection
    ''' reloads it.
    ''' </summary>
    Private m_Docu As CDocumentation

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Each helper is handed Me, so the helpers can reach the database, key figures and Friend
    ''' members of this connector.
    ''' </summary>
    Public Sub New()
        m_GetData = New CGetData(Me)
        m_SetData = New CSetData(Me)
        m_Updateable = New CUpdateable(Me)
    End Sub

#End Region

#Region " Document "

    ''' <summary>
    ''' Looks up a text in the cache loaded at logon; R3Message treats a result ending in
    ''' TEXT_NOT_FOUND as a missing text.
    ''' </summary>
    Friend Function GetProgramText(ByVal aTextId As String) As String

        Return m_ProgramTexts.GetText(aTextId)

    End Function

    ''' <summary>
    ''' Private explicit implementation of the interface member, so outside callers go through the
    ''' interface while code in the assembly calls GetProgramText directly.
    ''' </summary>
    Private Function GetProgramTextIfc(ByVal aTextId As String) As String Implements ISAPConsConnector.GetProgramText

        Return GetProgramText(aTextId)

    End Function

    Friend ReadOnly Property UserName() As String
        Get
            Return m_UserName
        End Get
    End Property

''' <summary>
''' Closes the workspace and then the database. Any error is logged and ignored, including the null
''' reference raised when Logon never opened a connection, and both references are cleared either
''' way so that a later Logon starts fresh.
''' </summary>
Public Sub Quit() Implements ISAPConsConnector.Quit
    Try
        m_Workspace.Close()
        m_Database.Close()
    Catch exc As Exception
        If m_Logger.IsErrorEnabled Then
            m_Logger.Error("Quit", exc)
        End If
    End Try
    m_Workspace = Nothing
    m_Database = Nothing
End Sub

''' <summary>
''' Synchronous function which executes the logon to the Microsoft Access database
''' and loads initial metadata.
''' </summary>
''' <param name="aLogonData"></param>
''' <returns>True in case of successful logon.<br/>
''' False if logon failed or if invalid parameters were passed.
''' </returns>
Public Function Logon(ByVal aLogonData As SAPConsBase.CLogonData) As Boolean Implements ISAPConsConnector.Logon
    ' Declared before the Try block so that the Finally block below can close whichever recordsets
    ' are still open when loading the metadata fails.
    Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
    Dim rc As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

    ' A repeated logon first drops the previous connection; only the database reference is tested,
    ' and the workspace is closed together with it.
    If Not m_Database Is Nothing Then
        m_Database.Close()
        m_Workspace.Close()
        m_Database = Nothing
        m_Workspace = Nothing
    End If
    ' Forces Documentation to rebuild for the new connection.
    m_Docu = Nothing

        If m_IsDebugEnabled Then
            m_Logger.Debug("Version " & My.Application.Info.Version.Major.ToString(CultureInfo.InvariantCulture) &
                            "." & My.Application.Info.Version.Minor.ToString(CultureInfo.InvariantCulture) &
                            "." & My.Application.Info.Version.Build.ToString(CultureInfo.InvariantCulture) &
                            "." & My.Application.Info.Version.Revision.ToString(CultureInfo.InvariantCulture))

            m_Logger.Debug("Executing logon to MS Access with preset: User = " & aLogonData.User &
                ", Password = **** , Database = " & aLogonData.SystemId)

        End If
        ' Application user, password and database path are all mandatory; if any is missing, the
        ' method returns False before a connection is attempted.
        If String.IsNullOrEmpty(aLogonData.User) OrElse String.IsNullOrEmpty(aLogonData.Password) OrElse String.IsNullOrEmpty(aLogonData.SystemId) Then
            If m_IsDebugEnabled Then
                m_Logger.Debug("Not all mandatory parameters supplied -> quit the MS Access logon, return False.")
            End If
            Return False
        End If

        ' Stored before the database is opened, so the user name is already set when
        ' AddStdParameter binds queries.
        m_UserName = aLogonData.User

        If m_IsDebugEnabled Then
            m_Logger.Debug("Calling OpenDatabase")
        End If

        ' OpenDatabase throws when the workspace, the database or the user check fails; because
        ' this call is outside the Try block, such failures leave Logon as exceptions rather than
        ' as a False result.
        OpenDatabase(aLogonData)

        If m_IsDebugEnabled Then
            m_Logger.Debug("Open Database successul")
        End If

        If m_IsDebugEnabled Then
            m_Logger.Debug("Saving Logon Information")
        End If

        ' IT10795: Save Access connection
        Dim lAccessConfigSection As CAccessConfigSection = CSettings.LoadAccessSettings()

        ' The user name and database path are written to the Access settings section before the
        ' connection checks below, so they are saved even when those checks then return False.
        With lAccessConfigSection.AccessElement
            .User = m_UserName
            .Database = aLogonData.SystemId
        End With
        ' Minimal mode writes back only the properties that differ from their inherited values.
        lAccessConfigSection.CurrentConfiguration.Save(System.Configuration.ConfigurationSaveMode.Minimal)

        ' If the connect failed, probably because we couldn't open the database then return false
        If m_Workspace Is Nothing Then
            If m_Logger.IsErrorEnabled Then
                m_Logger.Error("No workspace")
            End If
            Return False
        End If

        If String.IsNullOrEmpty(m_UserName) Then
            If m_Logger.IsErrorEnabled Then
                m_Logger.Error("No User")
            End If
            Return False
        End If

        If m_Database Is Nothing Then
            If m_Logger.IsErrorEnabled Then
                m_Logger.Error("No Database Object")
            End If
            Return False
        End If

        ' Once we are loaded, default to True
        Logon = True

        If m_IsDebugEnabled Then
            m_Logger.Debug("Retrieving initial data")
        End If
        ' Get the information about the aspects this connector supports
        If m_IsDebugEnabled Then
            m_Logger.Debug("Aspects")
        End If

        ' Loads the single aspect; IsValidAspect later compares request ids against its AspectId.
        m_AspDefs.Load(m_Database)

        ' Get the variable characteristics for this aspect/connector
        If m_IsDebugEnabled Then
            m_Logger.Debug("Characteristics")
        End If

        ' Characteristic definitions used by IsValidCharacteristic, BuildSelectStmt and the error
        ' parameters built through CAspectDefinition.
        m_CharDefs.Load(m_Database)

        ' Get the program texts
        If m_IsDebugEnabled Then
            m_Logger.Debug("Texts")
        End If

        ' Program texts feed R3Message and ProcessError.
        m_ProgramTexts.Load(m_Database)

        If m_IsDebugEnabled Then
            m_Logger.Debug("Dependencies")
        End If

        ' Dependency definitions drive IsValidBinding, DependantChar and GetCompChar.
        m_DependentChar.Load(m_Database)

        Try
            If m_IsDebugEnabled Then
                m_Logger.Info("Load Aliases")
            End If
            ' The three lists are cleared before reloading, so a second logon does not add
            ' duplicates; FieldTranslate and KeyFigure would otherwise meet the old entries first.
            m_Aliases.Clear()
            m_FieldTrans.Clear()
            m_KeyDefs.Clear()
            ' MoveLast followed by MoveFirst makes DAO populate the whole recordset before
            ' iteration; here it is guarded by EOF because DAO raises an error for MoveLast on an
            ' empty recordset.
            rs = m_Database.OpenRecordset("Select * from GAXL_ALIAS")
            If Not rs.EOF Then
                rs.MoveLast()
                rs.MoveFirst()
            End If
            Dim lAlias As MyGlobals.CharAlias
            While Not rs.EOF
                lAlias = New MyGlobals.CharAlias
                ' Each alias maps a characteristic and value type to a replacement characteristic
                ' and type, which GetAliases returns.
                lAlias.CharId = MyGlobals.GetString(rs.Fields("char_id"))
                lAlias.NewId = MyGlobals.GetString(rs.Fields("new_id"))
                lAlias.NewType = MyGlobals.GetString(rs.Fields("new_type"))
                lAlias.TypeId = MyGlobals.GetString(rs.Fields("value_type"))
                m_Aliases.Add(lAlias)
                rs.MoveNext()
            End While
            If m_IsDebugEnabled Then
                m_Logger.Debug("Load FieldName translation")
            End If

            rs.Close()
            ' Field translations from two tables go into one list: characteristic ids from
            ' GAXL_CHAR_DEF and key-figure ids from GAXL_KEYFIG, each mapped to its Access column
            ' name.
            rs = m_Database.OpenRecordset("Select * from GAXL_CHAR_DEF")
            rs.MoveLast()
            rs.MoveFirst()
            Dim rt As MyGlobals.FieldTranslation

            While Not rs.EOF
                rt = New MyGlobals.FieldTranslation

                rt.R3Id = MyGlobals.GetString(rs.Fields("char_id")).Trim
                ' ITDEV-000059
                If (Not MyGlobals.IsDBNull(rs.Fields("field"))) Then
                    rt.Access = MyGlobals.GetString(rs.Fields("field"))
                End If
                m_FieldTrans.Add(rt)
                rs.MoveNext()
            End While

            ' A second recordset variable is used so that the Finally block can close it
            ' independently of rs.
            rc = m_Database.OpenRecordset("Select * from GAXL_KEYFIG")
            rc.MoveLast()
            rc.MoveFirst()
            While Not rc.EOF
                rt = New MyGlobals.FieldTranslation

                rt.R3Id = MyGlobals.GetString(rc.Fields("value_id")).Trim
                ' ITDEV-000059
                If (Not MyGlobals.IsDBNull(rc.Fields("field"))) Then
                    rt.Access = MyGlobals.GetString(rc.Fields("field")).Trim
                End If
                m_FieldTrans.Add(rt)
                rc.MoveNext()
            End While

            'Load key figures
            If m_IsDebugEnabled Then
                m_Logger.Debug("Load KeyFigs")
            End If
            rs.Close()
            ' GAXL_KEYFIG is read again to build the key-figure list. When unit is set, it names
            ' the unit source: a column for the First() term in BuildSelectStmt, and a
            ' semicolon-separated list of characteristics in ComputeUnitMatrix. When unit is
            ' empty, the unit comes from SQLStatement, and ChangesOn lists the semicolon-separated
            ' fields the unit depends on.
            rs = m_Database.OpenRecordset("Select * from GAXL_KEYFIG")
            rs.MoveLast()
            rs.MoveFirst()

            While Not rs.EOF

                Dim kf As New MyGlobals.KeyFig

                kf.CharId = MyGlobals.GetString(rs.Fields("value_id")).Trim
                kf.Unit = MyGlobals.GetString(rs.Fields("unit")).Trim

                kf.SQLStatement = MyGlobals.GetString(rs.Fields("SQLStatement"))
                kf.ChangesOn = MyGlobals.GetString(rs.Fields("ChangesOn"))

                m_KeyDefs.Add(kf)

                rs.MoveNext()

            End While

        Catch ex As Exception
        If m_Logger.IsErrorEnabled Then
            m_Logger.Error("Method Logon: Exception when reading data from recordset: ", ex)
        End If
        ' Any error while reading the metadata tables becomes a False result after logging; the
        ' workspace and database opened above are left open.
        Return False

        Finally
            ' Runs on both success and failure; rs has been closed and reopened several times, and
            ' only its latest recordset is closed here.
            If Not rs Is Nothing Then
                rs.Close()
            End If
            If Not rc Is Nothing Then
                rc.Close()
            End If
        End Try

End Function

''' <summary>
''' Creates a Jet workspace with the Access account, opens the database file named by SystemId, and
''' confirms that the application user and password exist in the user table. Failures end in an
''' exception: a COM error becomes an ApplicationException carrying its message, and any other
''' exception, including the invalid-credentials one, is logged and rethrown.
''' </summary>
Private Sub OpenDatabase(ByVal aLogonData As CLogonData)

        Dim lRS As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Try

            If m_IsDebugEnabled Then
                m_Logger.Debug("Call to CreateWorkspace")
                m_Logger.Debug("LogonForm.XSUser: " & aLogonData.AccessUser)
                Dim DbEngV As String = CSingleton.Instance.DBEngine.Version
                m_Logger.Debug("Version of dbengine: " & DbEngV)
                m_Logger.Debug("  with parameters: " & aLogonData.AccessUser & ", ****, " & WorkspaceTypeEnum.dbUseJet.ToString)
            End If
            ' The workspace is named AccessOCX and logs in with the Access account, which is
            ' separate from the application user checked against the user table below.
            m_Workspace = CSingleton.Instance.DBEngine.CreateWorkspace("AccessOCX", aLogonData.AccessUser, aLogonData.AccessPassword, WorkspaceTypeEnum.dbUseJet)

            If m_Workspace Is Nothing Then
                m_Logger.Error("No workspace")
            End If
            If m_IsDebugEnabled Then
                m_Logger.Debug("Call to OpenDatabase")
                m_Logger.Debug("Database name: " & aLogonData.SystemId)
            End If
            ' SystemId is used as the path of the database file.
            m_Database = m_Workspace.OpenDatabase(aLogonData.SystemId)
            If m_Database Is Nothing Then
                m_Logger.Error("No databaseobject")
            End If
            If m_IsDebugEnabled Then
                m_Logger.Debug("Selecting User: " & aLogonData.User)
            End If
            ' Both values are placed between double quotes, so QuoteValue doubles any quote inside
            ' them to keep the literal intact; for example, a"b becomes a""b.
            lRS = m_Database.OpenRecordset("Select * from user where user = """ & QuoteValue(aLogonData.User) & """ and Password = """ & QuoteValue(aLogonData.Password) & """")
            If m_IsDebugEnabled Then
                m_Logger.Debug("Recordset initialized")

            End If
            ' No matching row means wrong credentials. The recordset and workspace are closed and
            ' the database reference is cleared before throwing, and lRS is set to Nothing so that
            ' the Finally block does not close it a second time.
            If lRS.EOF Then
                ' wir erwarten uns einen Eintrag
                If Not m_Database Is Nothing Then
                    lRS.Close()
                    lRS = Nothing
                    m_Workspace.Close()
                    m_Database = Nothing
                End If
                If m_IsDebugEnabled Then
                    m_Logger.Debug("Open Database failed")
                End If
            Throw New ApplicationException("Invalid user name or password")
            End If


        Catch ex As System.Runtime.InteropServices.COMException
            ' The COM error text is passed on as an ApplicationException; with debug logging on,
            ' the engine and workspace properties are also written to the log.
            If Not m_Database Is Nothing Then
                m_Database = Nothing
            End If
            m_Logger.Error("Exception in method OpenDatabase", ex)

            If m_IsDebugEnabled Then
                TraceDatabaseEnvironment()
                m_Logger.Debug("Open Database failed")
            End If
            Throw New ApplicationException(ex.Message)
        Catch exc As Exception
            m_Logger.Error("Exception in method OpenDatabase:", exc)
            If m_IsDebugEnabled Then
                m_Logger.Debug("Open Database failed")
            End If
            Throw
        Finally

            If Not lRS Is Nothing Then
                lRS.Close()
            End If
            If m_IsDebugEnabled Then
                m_Logger.Debug("Close Recordset")
                m_Logger.Debug("Exit from OpenDatabase")
            End If
    End Try

End Sub

''' <summary>
''' Called only from the debug branch of the COM handler in OpenDatabase. It creates a separate
''' DBEngine and logs its version, its properties and the properties of its first workspace, then
''' closes that workspace. Any failure, such as a property whose value cannot be read, is logged and
''' swallowed, so the exception that OpenDatabase goes on to throw is not replaced.
''' </summary>
Private Sub TraceDatabaseEnvironment()
    Try

            If m_IsDebugEnabled Then
                m_Logger.Debug("Create Databaseengine ")
            End If

            Dim engine As DBEngine = New DBEngine
            If engine Is Nothing Then
                m_Logger.Error("Failed, bye")
                Exit Sub
            End If
            Dim prp As [Property]
            If m_IsDebugEnabled Then
                m_Logger.Debug("Version: " & engine.Version)
                For Each prp In engine.Properties
                    m_Logger.Debug(prp.Name & ": " & prp.Value.ToString)
                Next
            End If


            If m_IsDebugEnabled Then
                m_Logger.Debug("Get first workspace")
            End If
            Dim ws As Workspace = engine.Workspaces.Item(0)
            If ws Is Nothing Then
                m_Logger.Error("Failed, bye")
                Exit Sub
            End If

            If m_IsDebugEnabled Then
                m_Logger.Debug("DAO properties")
                For Each prp In ws.Properties
                    m_Logger.Debug(prp.Name & ", " & prp.Value.ToString)
                Next
            End If

            ws.Close()


    Catch ex As Exception
        m_Logger.Error("Exception in method TraceDatabaseEnvironment:", ex)
    End Try
End Sub

#End Region

#Region " Model "

    ''' <summary>
    ''' Returns a one-element array holding the aspect instance loaded at logon.
    ''' </summary>
    Public Function AspectList() As IEnumerable(Of CAspectInstance) Implements ISAPConsConnector.AspectList

        If m_IsDebugEnabled Then
            m_Logger.Debug("CGAXL.AspectList")
        End If

        Return {m_AspDefs.AspectInstance}

    End Function

    ''' <summary>
    ''' Validates the id first; an invalid id becomes an ApplicationException whose message comes
    ''' from ProcessError, which is the ZIA program text or ASPECT_NOT_FOUND when that text is
    ''' missing.
    ''' </summary>
    Public Function Aspect(ByVal aAspectId As String) As CAspectInstance Implements ISAPConsConnector.Aspect

        If m_IsDebugEnabled Then
            m_Logger.Debug("CGAXL.Aspect")
        End If

        Try
            IsValidAspect(aAspectId)
            Return m_AspDefs.AspectInstance(aAspectId)
        Catch exc As CSAPConsAccessException
            If m_Logger.IsErrorEnabled Then
                m_Logger.Error("Aspect '" & aAspectId & "' is not valid.")
            End If
            Throw New ApplicationException(ProcessError(exc))
        End Try

    End Function

    ''' <summary>
    ''' Returns the characteristic definitions loaded at logon, after the same aspect check and
    ''' error translation as Aspect.
    ''' </summary>
    Public Function AspectDefinitionList(ByVal aAspectId As String) _
                        As IEnumerable(Of CCharDefinition) Implements ISAPConsConnector.AspectDefinitionList

        If m_IsDebugEnabled Then
            m_Logger.Debug("CGAXL.AspectDefinitionList")
        End If

        Try
            IsValidAspect(aAspectId)
            Return m_CharDefs.Result
        Catch exc As CSAPConsAccessException
            If m_Logger.IsErrorEnabled Then
                m_Logger.Error("Aspect '" & aAspectId & "' is not valid.")
            End If
            Throw New ApplicationException(ProcessError(exc))
        End Try

    End Function

    ''' <summary>
    ''' Returns a list of dependent characteristics for the specified characteristic and usage type.
    ''' </summary>
    ''' <param name="aAspectId"></param>
    ''' <param name="aCharId"></param>
    ''' <param name="aUsage"></param>
    ''' <returns></returns>
    Public Function DependantChar(ByVal aAspectId As String, ByVal aCharId As String, _
                         ByVal aUsage As UsageType) As IEnumerable(Of String) Implements ISAPConsConnector.DependantChar

        If m_IsDebugEnabled Then
            m_Logger.Debug("CGAXL.DependantChar")
        End If
        ' Unlike Aspect, an invalid aspect here propagates as the raw CSAPConsAccessException,
        ' without translation by ProcessError.
        IsValidAspect(aAspectId)

        Return m_DependentChar.GetDepCharList(aCharId, aUsage)
    End Function

    ''' <summary>
    ''' Each list method reloads its helper object from the database on every call and returns that
    ''' helper's Result, so the next call of the same method overwrites the result.
    ''' </summary>
    Public Function CharValueList(ByVal aAspectId As String, ByVal aCharId As String, _
                            ByVal aBindingArray As IEnumerable(Of CCharIdValueId), _
                            ByVal aTextType As TextType) As IEnumerable(Of CValue) Implements ISAPConsConnector.CharValueList

        If m_IsDebugEnabled Then
            m_Logger.Debug("CGAXL.CharValues")
        End If

        m_CharValues.Load(Me, m_Database, aAspectId, aCharId, aBindingArray)
        Return m_CharValues.Result

    End Function

    ''' <summary>
    ''' Set list for the characteristic under the given bindings, recomputed on each call.
    ''' </summary>
    Public Function CharSetList(ByVal aAspectId As String, ByVal aCharId As String, _
                            ByVal aBindingArray As IEnumerable(Of CCharIdValueId)) As IEnumerable(Of CValue) Implements ISAPConsConnector.CharSetList

        If m_IsDebugEnabled Then
            m_Logger.Debug("CGAXL.CharSets")
        End If
        m_CharSets.Load(Me, m_Database, aAspectId, aCharId, aBindingArray)
        Return m_CharSets.Result
    End Function

    ''' <summary>
    ''' Hierarchy list for the characteristic under the given bindings, recomputed on each call.
    ''' </summary>
    Public Function CharHierarchyList(ByVal aAspectId As String, ByVal aCharId As String, _
                            ByVal aBindingArray As IEnumerable(Of CCharIdValueId)) As IEnumerable(Of CValue) Implements ISAPConsConnector.CharHierarchyList

        If m_IsDebugEnabled Then
            m_Logger.Debug("CGAXL.CharHierarchies")
        End If
        m_CharHier.Load(Me, m_Database, aAspectId, aCharId, aBindingArray)
        Return m_CharHier.Result
    End Function

    Public Function CharAttributeList(ByVal aAspectId As String, ByVal aCharId As String, _
                         ByVal aBindingArray As IEnumerable(Of CCharIdValueId)) As IEnumerable(Of CValue) Implements ISAPConsConnector.CharAttributeList

        If m_IsDebugEnabled Then
            m_Logger.Debug("CGAXL.CharAttributes")
        End If
        m_CharAttributes.Load(Me, m_Database, aAspectId, aCharId)
        Return m_CharAttributes.Result

    End Function

    ''' <summary>
    ''' Values of one set of the characteristic, reloaded under the given bindings.
    ''' </summary>
    Public Function SetValues(ByVal aAspectId As String, ByVal aCharId As String, _
                               ByVal aSetId As String, ByVal aBindingArray As IEnumerable(Of CCharIdValueId), _
                               ByVal aTextType As TextType) As IEnumerable(Of CValue) Implements ISAPConsConnector.SetValues

        If m_IsDebugEnabled Then
            m_Logger.Debug("CGAXL.SetValues")
        End If
        m_SetValues.Load(Me, m_Database, aAspectId, aCharId, aSetId, aBindingArray)
        Return m_SetValues.Result
    End Function

    ''' <summary>
    ''' Reads one attribute of one characteristic value; the helper keeps only this latest result.
    ''' </summary>
    Public Function AttributeValue(ByVal aAspectId As String, ByVal aCharId As String, _
                        ByVal aAttribId As String, ByVal aCharValue As String, ByVal aBindingArray As IEnumerable(Of CCharIdValueId)) As String Implements ISAPConsConnector.AttributeValue

        If m_IsDebugEnabled Then
            m_Logger.Debug("CGAXL.AttributeValue")
        End If
        m_AttributeValue.Load(Me, m_Database, aAspectId, aCharId, aAttribId, aCharValue, aBindingArray)

        Return m_AttributeValue.Result

    End Function

    ''' <summary>
    ''' Nodes and values of one hierarchy of the characteristic, reloaded under the given bindings
    ''' on each call.
    ''' </summary>
    Public Function HierarchyValues(ByVal aAspectId As String, ByVal aCharId As String, _
                    ByVal aHierId As String, ByVal aBindingArray As IEnumerable(Of CCharIdValueId), _
                    ByVal aTextType As TextType, Optional ByVal aInvalidate As Boolean = False) As IEnumerable(Of CHryValue) Implements ISAPConsConnector.HierarchyValues

        If m_IsDebugEnabled Then
            m_Logger.Debug("CGAXL.HierarchyValues")
        End If
        m_HierarchyValues.Load(Me, m_Database, aAspectId, aCharId, aHierId, aBindingArray)
        Return m_HierarchyValues.Result

    End Function

    Public Function GetData(ByVal aAspectId As String, ByVal aSignHandling As SignHandlingType, _
                ByVal aReturnUnits As Boolean, ByVal aVectors As IEnumerable(Of CVector)) As CGetDataResult Implements ISAPConsConnector.GetData

        ProfileInit()
        ProfileStart(0)
        If m_IsDebugEnabled Then
            m_Logger.Debug("CGAXL.GetData")
        End If
        ' The shared CGetData instance is reloaded, and its Result is returned until the next
        ' GetData call replaces it.
        m_GetData.Load(m_Database, aAspectId, aSignHandling, aReturnUnits, aVectors)
        ProfileStop(0)
        ProfilePrint()

        Return m_GetData.Result

    End Function

    Public Function SetData(ByVal aAspectId As String, ByVal aTestrun As Boolean, _
                            ByVal aSignHandling As SignHandlingType, ByVal aValidate As Boolean, _
                            ByVal aVectors As IEnumerable(Of CVector), _
                            ByVal aData As IEnumerable(Of CDataInstance), ByVal aUpdateMode As UpdateModeType, _
                            Optional ByVal aIsLast As Boolean = True, Optional ByVal aCallNo As Integer = 0) As CSetDataResult Implements ISAPConsConnector.SetData

        If m_IsDebugEnabled Then
            m_Logger.Debug("CGAXL.SetData")
        End If

        ' Passes the test-run, validation and update-mode flags to CSetData; the transaction
        ' helpers BeginTrans, CommitTrans and Rollback below act on the same workspace.
        m_SetData.Load(m_Database, aAspectId, aSignHandling, aTestrun, aValidate, aVectors, aData, aUpdateMode)

        Return m_SetData.Result


    End Function

    Public Function Updateable(ByVal aAspectId As String, ByVal aVectors As IEnumerable(Of CVector)) As CSetDataResult Implements ISAPConsConnector.Updateable

        If m_IsDebugEnabled Then
            m_Logger.Debug("CGAXL.Updateable")
        End If
        ' Evaluates the vectors through CUpdateable and reports in the same CSetDataResult type
        ' that SetData uses.
        m_Updateable.Load(m_Database, aAspectId, aVectors)
        Return m_Updateable.Result

    End Function

    ''' <summary>
    ''' Always throws an ApplicationException without reading any parameter.
    ''' </summary>
    Public Function GetMassData(ByVal aAspectId As String, ByVal aSignHandling As SignHandlingType, _
                            ByVal aReturnUnits As Boolean, ByVal aAddDefaults As Boolean, ByVal aAdjustToItgrp As Boolean, _
                            ByVal aVectors As IEnumerable(Of CVector), ByVal aSortDef As IEnumerable(Of CSortDef)) As CGetMassDataResult Implements ISAPConsConnector.GetMassData
        ' An empty sortation means that the conslidation object decides about the
        ' default optimized sortation.
        ' nevertheless, the consolidation object must return only sorted data.
        Throw New ApplicationException("Consolidation based on MS Access database does not support mass interface (pivot tables).")

    End Function

    ''' <summary>
    ''' Returns the documentation related to the logical aspect that is supported by this connector
    ''' </summary>
    ''' <returns>Each 'connector aspect' (i.e. logical aspect) has a fixed documentation which
    ''' is returned by this method.</returns>
    Public Function Documentation() As CDocuInstance Implements ISAPConsConnector.Documentation
        If m_IsDebugEnabled Then
            m_Logger.Debug("CGAXL.Documentation")
        End If

        ' Built on the first request after each logon and reused after that; the loader receives
        ' the workspace as well as the database.
        If m_Docu Is Nothing Then
            m_Docu = New CDocumentation
            m_Docu.Load(Me, m_Workspace, m_Database)
        End If
        Return m_Docu
    End Function

#End Region

#Region " Validity checks "

    ''' <summary>
    ''' Checks if the passed ID is the id of an aspect supported by this connector
    ''' </summary>
    ''' <param name="aAspectId">ID of an aspect</param>
    ''' <remarks>Throws an exception if the passed ID is not valid</remarks>
    Friend Sub IsValidAspect(ByVal aAspectId As String)
        ' With a single aspect, validation is one comparison of the normalized id with the loaded
        ' aspect id; the comparison is case-sensitive under the invariant culture, so NormalizeID
        ' decides which spellings match.
        If String.Compare(m_AspDefs.AspectId, NormalizeID(aAspectId), StringComparison.InvariantCulture) <> 0 Then
            Throw New CSAPConsAccessException With {.ErrorCode = CSAPConsAccessException.ERR_CAS_INVALID_ASPECT, .Parameter = aAspectId}
        End If
    End Sub

    ''' <summary>
    ''' Checks if the passed char + attrib is a valid one
    ''' </summary>
    ''' <param name="aChar">ID of an characteristic</param>
    ''' <param name="aAttrib">ID of an attribute</param>
    ''' <remarks>Throws an exception if the passed ID is not valid</remarks>
    Friend Sub IsValidAttribute(ByVal aChar As String, ByVal aAttrib As String)
        Dim qd As Microsoft.Office.Interop.Access.Dao.QueryDef

        ' Looks up the pair with FindFirst on the stored query GAXL_CHAR_ATTRIBUTES; the recordset
        ' is closed on both paths before the method returns or throws.
        qd = OpenQuery("GAXL_CHAR_ATTRIBUTES", m_Database)
        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset = qd.OpenRecordset
        rs.FindFirst("char_id = """ & QuoteValue(aChar) & """ and attrib_id = """ & QuoteValue(aAttrib) & """")

        If rs.NoMatch Then
            rs.Close()
            Throw New CSAPConsAccessException With {.ErrorCode = CSAPConsAccessException.ERR_CAS_INVALID_ATTRIB, .Parameter = aAttrib}
        Else
            rs.Close()
        End If

    End Sub

    ''' <summary>
    ''' Checks whether the passed ID is the id of a characteristic supported for the current aspect
    ''' </summary>
    ''' <param name="aCharId">ID of an characteristic</param>
    ''' <remarks>Throws an exception if the passed ID is not valid</remarks>
    Friend Sub IsValidCharacteristic(ByVal aCharId As String)
        ' GetAspectDefinition returning Nothing for an unknown id signals an invalid
        ' characteristic.
        If m_CharDefs.GetAspectDefinition(aCharId, True) Is Nothing Then
            Throw New CSAPConsAccessException With {.ErrorCode = CSAPConsAccessException.ERR_CAS_INVALID_CHARACTERISTIC, .Parameter = aCharId}
        End If
    End Sub

    ''' <summary>
    ''' Checks whether the passed ID is the id of a valid hierarchy for the specified characteristic.
    ''' </summary>
    ''' <param name="aChar">Characteristic identifier.</param>
    ''' <param name="aHier">Hierarchy identifier.</param>
    ''' <param name="aDepBind">Dependencies.</param>
    ''' <remarks>Throws an exception if the passed ID is not valid.</remarks>
    Friend Sub IsValidHierarchy(ByVal aChar As String, ByVal aHier As String, ByVal aDepBind As IEnumerable(Of CCharIdValueId))
        Dim qd As Microsoft.Office.Interop.Access.Dao.QueryDef

        ' Each characteristic has its own stored query, named GAXL_CHAR_HIER_ followed by the
        ' characteristic id; a Nothing result from OpenQuery counts as an invalid hierarchy.
        qd = OpenQuery("GAXL_CHAR_HIER_" & aChar, m_Database)
        If qd Is Nothing Then
            Throw New CSAPConsAccessException With {.ErrorCode = CSAPConsAccessException.ERR_CAS_INVALID_HIERARCHY, .Parameter = aHier}
        End If
        ' Dependent characteristic values and the user are bound to the query parameters before
        ' the recordset is opened.
        BindDependents(qd, aDepBind)
        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset = qd.OpenRecordset(RecordsetTypeEnum.dbOpenDynaset)
        ' Linear scan that compares the trimmed hier_id exactly, and case-sensitively, with aHier;
        ' the recordset is closed before the method returns or throws.
        Do Until rs.EOF()
            If GetString(rs.Fields("hier_id")).Trim = aHier Then
                rs.Close()
                Return
            End If
            rs.MoveNext()
        Loop
        rs.Close()
        Throw New CSAPConsAccessException With {.ErrorCode = CSAPConsAccessException.ERR_CAS_INVALID_HIERARCHY, .Parameter = aHier}

    End Sub

    ''' <summary>
    ''' Checks whether the passed ID is the id of a valid set for the characteristic.
    ''' </summary>
    ''' <param name="aChar">Characteristic identifier.</param>
    ''' <param name="aSetId">Set id.</param>
    ''' <param name="aBindingArray"></param>
    ''' <remarks>Throws an exception if the passed ID is not valid.</remarks>
    Friend Sub IsValidSet(ByVal aChar As String, ByVal aSetId As String, ByVal aBindingArray As IEnumerable(Of CCharIdValueId))
        Dim qd As Microsoft.Office.Interop.Access.Dao.QueryDef

        ' Same pattern as IsValidHierarchy with the GAXL_CHAR_SET_ query; the stored set_id goes
        ' through NormalizeID but aSetId is compared as given, so callers must pass an already
        ' normalized id.
        qd = OpenQuery("GAXL_CHAR_SET_" & aChar, m_Database)
        If qd Is Nothing Then
            Throw New CSAPConsAccessException With _
            {.ErrorCode = CSAPConsAccessException.ERR_CAS_INVALID_SET, .Parameter = aSetId}
        End If
        BindDependents(qd, aBindingArray)
        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset = qd.OpenRecordset(RecordsetTypeEnum.dbOpenDynaset)
        Do Until rs.EOF()
            If NormalizeID(GetString(rs.Fields("set_id"))) = aSetId Then
                rs.Close()
                Return
            End If
            rs.MoveNext()
        Loop
        rs.Close()
        Throw New CSAPConsAccessException With {.ErrorCode = CSAPConsAccessException.ERR_CAS_INVALID_SET, .Parameter = aSetId}

    End Sub

    Friend Sub IsValidValue(ByVal aChar As String, ByVal aValue As String, ByVal aDepBind As IEnumerable(Of CCharIdValueId))
        Dim qd As Microsoft.Office.Interop.Access.Dao.QueryDef = Nothing
        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

        ' Confirms that aValue is among the values of the characteristic's GAXL_CHAR_VAL_ query
        ' under the bound dependents. Both error paths report the characteristic as rendered by
        ' the aspect definition's default member, followed by " = " and the value.
        qd = OpenQuery("GAXL_CHAR_VAL_" & aChar, m_Database)
        If qd Is Nothing Then
            Throw New CSAPConsAccessException With {.ErrorCode = _
                         CSAPConsAccessException.ERR_CAS_INVALID_CHAR_VALUE, _
                         .Parameter = CAspectDefinition(aChar, True) & " = " & aValue}
        End If
        BindDependents(qd, aDepBind)
        rs = qd.OpenRecordset(RecordsetTypeEnum.dbOpenDynaset)
        Do Until rs.EOF()
            If GetString(rs.Fields("value_id")).Trim = aValue Then
                rs.Close()
                Return
            End If
            rs.MoveNext()
        Loop
        rs.Close()
        Throw New CSAPConsAccessException With {.ErrorCode = _
                     CSAPConsAccessException.ERR_CAS_INVALID_CHAR_VALUE, _
                     .Parameter = CAspectDefinition(aChar, True) & " = " & aValue}

    End Sub

    ''' <summary>
    ''' Checks whether data on dependent characteristic is passed
    ''' </summary>
    ''' <param name="aDepBind"></param>
    ''' <param name="aCharId"></param>
    ''' <param name="aUsage"></param>
    ''' <remarks>Throws an exception if no value is passed although the dependent
    ''' characteristic is expected to be filled</remarks>
    Friend Sub IsValidBinding(ByVal aDepBind As IEnumerable(Of CCharIdValueId), ByVal aCharId As String, ByVal aUsage As UsageType)

        ' Every dependency of aCharId whose usage flag for aUsage is set needs at least one
        ' binding for its dependent characteristic. For example, if X depends on Y for this usage
        ' and the bindings name only Z, the binding is incomplete. Dependencies without the flag
        ' are not checked.
        For Each l_DepChar As CDepCharDefinition In m_DependentChar.DepChars
            If String.Compare(l_DepChar.CharId, aCharId, StringComparison.InvariantCulture) = 0 Then
                If l_DepChar.Usage(aUsage) = True Then
                    If aDepBind.Count(Function(p) String.Compare(p.CharId, l_DepChar.DepCharId, StringComparison.InvariantCulture) = 0) = 0 Then
                        Throw New CSAPConsAccessException With {.ErrorCode = CSAPConsAccessException.ERR_CAS_INCOMPLETE_BINDING}
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Determines the Access field name from the SAP characteristic name.
    ''' </summary>
    ''' <param name="aStr">The ID of the SAP characteristic.</param>
    ''' <param name="aIsKeyFig">Flag that indicates wether the field is used
    ''' with a key figure.</param>
    ''' <returns>The Access field name in case of success. Throws an exception otherwise.</returns>
    ''' <remarks>Throws an exception if no translation of aStr can be found.</remarks>
    Friend Function FieldTranslate(ByVal aStr As String, Optional ByVal aIsKeyFig As Boolean = False) As String

        ' Searches the combined list of characteristic and key-figure translations; the first
        ' entry with an exactly equal id wins, and its Access name can be Nothing when the table's
        ' field column was null.
        For Each l_FieldTranslation As MyGlobals.FieldTranslation In m_FieldTrans
            If String.Compare(l_FieldTranslation.R3Id, aStr, StringComparison.InvariantCulture) = 0 Then
                Return l_FieldTranslation.Access
            End If
        Next

        ' The error depends on the caller's flag: an unknown characteristic, or an unknown
        ' key-figure value reported as the KEYFIG label, " = " and the id.
        If aIsKeyFig = False Then
            Throw New CSAPConsAccessException With {.ErrorCode = CSAPConsAccessException.ERR_CAS_INVALID_CHARACTERISTIC, .Parameter = aStr}
        Else
            Throw New CSAPConsAccessException With {.ErrorCode = CSAPConsAccessException.ERR_CAS_INVALID_CHAR_VALUE, .Parameter = CAspectDefinition("KEYFIG", True) & " = " & aStr}
        End If

    End Function

#End Region

#Region " DAO Wrapper "

    Friend Sub CommitTrans()

        ' Transactions run on the workspace, so they cover all work done through the database
        ' opened in it.
        m_Workspace.CommitTrans()

    End Sub

    Friend Sub Rollback()

        ' Rolls back repeatedly until the workspace raises an error, which DAO does when no
        ' transaction is pending, so every nested BeginTrans level is undone.
        Do
            Try
                m_Workspace.Rollback()
            Catch
                Exit Do
            End Try
        Loop
    End Sub

    Friend Sub BeginTrans()

        m_Workspace.BeginTrans()

    End Sub

    ''' <summary>
    ''' Doubles the quotation marks of a value that is placed between quotation marks
    ''' in an SQL statement or a search criteria.
    ''' </summary>
    Private Shared Function QuoteValue(ByVal aValue As String) As String

        ' Nothing passes through unchanged; otherwise each double quote is doubled, for example
        ' 12"x becomes 12""x, so the value stays inside its surrounding quotes.
        If aValue Is Nothing Then
            Return aValue
        End If
        Return aValue.Replace("""", """""")

    End Function

#End Region

#Region " Get value "

    ''' <summary>
    ''' Returns the number of key figures
    ''' </summary>
    Friend ReadOnly Property KeyFigureCount() As Integer
        Get

            Return m_KeyDefs.Count

        End Get
    End Property

    ''' <summary>
    ''' Returns the ID of a key figure
    ''' </summary>
    Default Friend ReadOnly Property KeyFigureIdx(ByVal aIdx As Integer) As MyGlobals.KeyFig
        Get

            ' The index follows the row order of GAXL_KEYFIG at logon; an index outside 0 to
            ' KeyFigureCount - 1 raises the List's ArgumentOutOfRangeException.
            Return m_KeyDefs(aIdx)

        End Get
    End Property

    Friend ReadOnly Property KeyFigure(ByVal aCharId As String) As MyGlobals.KeyFig
    Get

        Dim lResult As MyGlobals.KeyFig
        ' SingleOrDefault also throws InvalidOperationException when two key figures share the id;
        ' an unknown id becomes an invalid key-figure value error.
        lResult = m_KeyDefs.SingleOrDefault(Function(p) String.Compare(p.CharId, aCharId, StringComparison.InvariantCulture) = 0)
        If lResult Is Nothing Then
            Throw New CSAPConsAccessException With {.ErrorCode = CSAPConsAccessException.ERR_CAS_INVALID_CHAR_VALUE, .Parameter = CAspectDefinition("KEYFIG", True) & " = " & aCharId}
        End If
        Return lResult

    End Get
    End Property

    ''' <summary>
    ''' Returns an instance of the CChar object that provides information
    ''' about the varaiable characteristics in the current logical aspect.
    ''' </summary>
    Friend ReadOnly Property CAspectDefinition() As CAspectDefinition
        Get

            ' Calls written as CAspectDefinition(id, flag) in this class go through this property
            ' to the default indexed member of the returned definitions object.
            Return m_CharDefs

        End Get
    End Property

    Friend ReadOnly Property Database() As Microsoft.Office.Interop.Access.Dao.Database
        Get

            ' Exposes the open database, which is Nothing outside a successful logon.
            Return m_Database

        End Get
    End Property

    ''' <summary>
    ''' Returns the unit of key figure aKeyFig for the current record of aRS, with fixed values
    ''' taking precedence over record fields. The values of the ChangesOn fields are concatenated
    ''' into a dependency key; for example, ChangesOn A;B with A fixed to 10 and B read from the
    ''' record as EUR gives the key 10EUR. Units are cached per key figure and key.
    ''' </summary>
    Friend Function ComputeUnit(ByVal aRS As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal aKeyFig As String, _
                                    ByVal aFixed As IEnumerable(Of CharVal)) As String

        Dim lUnitVal As String

        If aRS Is Nothing Then
            Throw New ArgumentNullException("aRS", "Parameter aRS is nothing.")
        End If
        If String.IsNullOrEmpty(aKeyFig) Then
            Throw New ArgumentException("Parameter aKeyFig is empty string or nothing.", "aKeyFig")
        End If
        If aFixed Is Nothing Then
            Throw New ArgumentNullException("aFixed", "Parameter aFixed is nothing.")
        End If

        ' Static locals of an instance method belong to the instance and persist across calls;
        ' this cache is separate from the one in ComputeUnitMatrix.
        Static lCache As New List(Of MyGlobals.UnitDef)(33)

        Static sb As New StringBuilder
        sb.Clear()

        lUnitVal = String.Empty

        ' KeyFigure throws for an unknown key figure before any work is done; empty segments, such
        ' as those from a trailing semicolon, are skipped.
        For Each lFldId As String In KeyFigure(aKeyFig).ChangesOn.Split(";"c)
            If Not String.IsNullOrEmpty(lFldId) Then
                Dim l_CharVal As CharVal
                ' Fixed values are matched by Access field name, which is the kind of name
                ' ChangesOn lists.
                l_CharVal = aFixed.SingleOrDefault(Function(p) String.Compare(p.CharIdAccess, lFldId, StringComparison.InvariantCulture) = 0)
                If Not l_CharVal Is Nothing Then
                    sb.Append(l_CharVal.ValueId)
                Else
                    Try
                        ' A dependency field that is neither fixed nor present in the record is
                        ' reported as a missing unit for that field.
                        sb.Append(GetString(aRS.Fields(lFldId)).Trim)
                    Catch ex As Exception
                        Throw New CSAPConsAccessException With {.ErrorCode = CSAPConsAccessException.ERR_CAS_MISSING_UNIT, .Parameter = CAspectDefinition(lFldId, False)}
                    End Try
                End If
            End If
        Next


        ' A key figure without ChangesOn values produces an empty key and is never cached, so its
        ' unit is recomputed each time.
        If sb.Length > 0 Then
            Dim l_Unit As MyGlobals.UnitDef
            l_Unit = lCache.SingleOrDefault(Function(p) String.Compare(p.KeyFig, aKeyFig, StringComparison.InvariantCulture) = 0 AndAlso _
                                                            String.Compare(p.Dependencies, sb.ToString, StringComparison.InvariantCulture) = 0)
            If Not l_Unit Is Nothing Then
                Return l_Unit.Value
            End If
        End If

        Dim l_KeyFig As MyGlobals.KeyFig
        l_KeyFig = m_KeyDefs.Single(Function(p) String.Compare(p.CharId, aKeyFig, StringComparison.InvariantCulture) = 0)

        '1. Check type unit keyfigure
        If String.IsNullOrEmpty(l_KeyFig.Unit) Then
            Dim lUnitRec As Microsoft.Office.Interop.Access.Dao.Recordset
            lUnitRec = m_Database.OpenRecordset(ReplaceParameterSQL(aRS, l_KeyFig.SQLStatement, aFixed))
            If lUnitRec.EOF Then
                lUnitVal = String.Empty
            Else
                lUnitVal = GetString(lUnitRec.Fields("unit"))
            End If
            lUnitRec.Close()
        Else
            '2. or else: a field with the same name as the keyfig extended by '$UNIT'
            lUnitVal = GetString(aRS.Fields(aKeyFig & "$UNIT")).Trim
            If String.Compare(lUnitVal, "NNNN", StringComparison.InvariantCulture) = 0 _
                OrElse String.Compare(lUnitVal, "XXXX", StringComparison.InvariantCulture) = 0 Then
                lUnitVal = String.Empty
            End If
        End If

        ' Only non-empty keys are cached, and entries are removed from the front, oldest first,
        ' once the list exceeds UNIT_DEF_CACHE_SIZE.
        If sb.Length > 0 Then
            Dim l_Unit As New MyGlobals.UnitDef With {.Dependencies = sb.ToString, .KeyFig = aKeyFig, .Value = lUnitVal}
            lCache.Add(l_Unit)
            While lCache.Count > UNIT_DEF_CACHE_SIZE
                lCache.RemoveAt(0)
            End While
        End If

        Return lUnitVal

    End Function

    ''' <summary>
    ''' Matrix counterpart of ComputeUnit for the cell at column aX and row aY. The key figure and
    ''' each dependency value are taken from the fixed values first, then from the X dimensions at
    ''' index aX, then from the Y dimensions at index aY.
    ''' </summary>
    Friend Function ComputeUnitMatrix(ByVal aFixed As IEnumerable(Of CharVal), _
                                      ByVal aXDim As CharValDimension, _
                                      ByVal aYDim As CharValDimension, _
                                      ByVal aX As Integer, ByVal aY As Integer) As String

        If aFixed Is Nothing Then
            Throw New ArgumentNullException("aFixed", "Parameter aFixed is nothing.")
        End If

        If aXDim Is Nothing Then
            Throw New ArgumentNullException("aXDim", "Parameter aXDim is nothing.")
        End If

        If aYDim Is Nothing Then
            Throw New ArgumentNullException("aYDim", "Parameter aYDim is nothing.")
        End If

        Dim lUnitVal As String

        Static lCache As New List(Of MyGlobals.UnitDef)(33)

        Static sb As New StringBuilder
        sb.Clear()

        Dim lKeyFig As String
        lKeyFig = String.Empty

        Dim lKeyFigVal As CharVal
        ' The key figure must be fixed or appear as a KEYFIG characteristic in one of the two
        ' dimensions; otherwise a missing-unit update error naming KEYFIG is thrown.
        lKeyFigVal = aFixed.SingleOrDefault(Function(p) String.Compare(p.CharId, "KEYFIG", StringComparison.InvariantCulture) = 0)
        If Not lKeyFigVal Is Nothing Then
            lKeyFig = lKeyFigVal.ValueId
        Else
            For lDimIdx As Integer = 0 To aXDim.Count - 1
                If String.Compare(aXDim.GetBaseCharVal(lDimIdx).CharId, "KEYFIG", StringComparison.InvariantCulture) = 0 Then
                    lKeyFig = aXDim(lDimIdx)(aX).ValueId
                    Exit For
                End If
            Next
            If String.IsNullOrEmpty(lKeyFig) Then
                For lDimIdx As Integer = 0 To aYDim.Count - 1
                    If String.Compare(aYDim.GetBaseCharVal(lDimIdx).CharId, "KEYFIG", StringComparison.InvariantCulture) = 0 Then
                        lKeyFig = aYDim(lDimIdx)(aY).ValueId
                        Exit For
                    End If
                Next
            End If
        End If
        If String.IsNullOrEmpty(lKeyFig) Then
            Throw New CSAPConsAccessException With {.ErrorCode = ERR_UPDATE, .MessageID = ID_ERR_MISSING_UNIT, .Parameter = CAspectDefinition("KEYFIG", True)}
        End If


        Dim lUnitFld As String()
        ' Dependencies come from ChangesOn when the key figure has no unit setting; otherwise they
        ' come from the unit setting itself. Both are split on semicolons.
        If String.IsNullOrEmpty(KeyFigure(lKeyFig).Unit) Then
            lUnitFld = KeyFigure(lKeyFig).ChangesOn.Split(";"c)
        Else
            lUnitFld = KeyFigure(lKeyFig).Unit.Split(";"c)
        End If

        For Each lFldId As String In lUnitFld
            If Not String.IsNullOrEmpty(lFldId) Then
                ' Unlike ComputeUnit, fixed values are matched here by characteristic id rather
                ' than by Access field name.
                Dim lCV As CharVal = aFixed.SingleOrDefault(Function(p) String.Compare(p.CharId, lFldId, StringComparison.InvariantCulture) = 0)
                If Not lCV Is Nothing Then
                    sb.Append(lCV.ValueId)
                    ' Clearing the loop variable marks the field as resolved; a field that is
                    ' still non-empty after the fixed values and both dimensions are checked ends
                    ' in a missing-unit error.
                    lFldId = String.Empty
                Else
                    For lDimIdx As Integer = 0 To aXDim.Count - 1
                        If String.Compare(aXDim.GetBaseCharVal(lDimIdx).CharId, lFldId, StringComparison.InvariantCulture) = 0 Then
                            sb.Append(aXDim(lDimIdx)(aX).ValueId)
                            lFldId = String.Empty
                            Exit For
                        End If
                    Next
                    If Not String.IsNullOrEmpty(lFldId) Then
                        For lDimIdx As Integer = 0 To aYDim.Count - 1
                            If String.Compare(aYDim.GetBaseCharVal(lDimIdx).CharId, lFldId, StringComparison.InvariantCulture) = 0 Then
                                sb.Append(aYDim(lDimIdx)(aY).ValueId)
                                lFldId = String.Empty
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
            If Not String.IsNullOrEmpty(lFldId) Then
                Throw New CSAPConsAccessException With {.ErrorCode = ERR_UPDATE, .MessageID = ID_ERR_MISSING_UNIT, .Parameter = CAspectDefinition(lFldId, False)}
            End If
        Next

        If sb.Length > 0 Then
            Dim lUnit = lCache.SingleOrDefault(Function(p) String.Compare(p.KeyFig, lKeyFig, StringComparison.InvariantCulture) = 0 AndAlso _
                                                            String.Compare(p.Dependencies, sb.ToString, StringComparison.InvariantCulture) = 0)
            If Not lUnit Is Nothing Then
                Return lUnit.Value
            End If
        End If

        ' When the key figure has a unit setting, the unit is the concatenated dependency values
        ' themselves; for example, a setting of CURR with CURR = EUR in the X dimension gives EUR.
        ' Otherwise the SQL statement runs after ReplaceParameterMatrix substitutes the cell's
        ' values.
        If Not String.IsNullOrEmpty(KeyFigure(lKeyFig).Unit) Then
            lUnitVal = sb.ToString
        Else
            Dim lUnitRec As Microsoft.Office.Interop.Access.Dao.Recordset
            lUnitRec = m_Database.OpenRecordset(ReplaceParameterMatrix(aFixed, aXDim, aYDim, aX, aY, KeyFigure(lKeyFig).SQLStatement))
            If lUnitRec.EOF Then
                lUnitVal = String.Empty
            Else
                lUnitVal = GetString(lUnitRec.Fields("unit"))
            End If
            lUnitRec.Close()
        End If

        If sb.Length > 0 Then
            Dim lUnit = New MyGlobals.UnitDef With {.Dependencies = sb.ToString, .KeyFig = lKeyFig, .Value = lUnitVal}
            lCache.Add(lUnit)
            While lCache.Count > UNIT_DEF_CACHE_SIZE
                lCache.RemoveAt(0)
            End While
        End If

        Return lUnitVal

    End Function

    ''' <summary>
    ''' Builds the Access SQL that sums key figures from FILC_DB for one request, or returns an
    ''' empty string when nothing would be selected. For example, a list with field F1 (values A and
    ''' B under Use_Unknown_NoMatch) and key figure K in column FK, with NORMAL sign handling,
    ''' gives: Select [F1],Sum([FK]) as [K], False as [$INVERT] From FILC_DB Where ([FK] &lt;&gt; 0
    ''' OR KzSp = "*") AND ( [F1] in ("A","B"))Group By [F1].
    ''' </summary>
    Friend Function BuildSelectStmt(ByVal aCharValList As CharValList, ByVal aFixed As IEnumerable(Of CharVal), _
                                ByVal aSignHandling As SignHandlingType) As String

        If aCharValList Is Nothing Then
            Throw New ArgumentNullException("aCharValList", "Parameter aCharValList is nothing.")
        End If
        If aFixed Is Nothing Then
            Throw New ArgumentNullException("aFixed", "Parameter aFixed is nothing.")
        End If

        ' The builders are instance-level statics that are reused between calls and cleared here,
        ' so each call builds its statement from empty buffers.
        Static lobjSQL As New StringBuilder
        Static lobjFields As New StringBuilder
        Static lobjGByFields As New StringBuilder
        Static lobjWhere As New StringBuilder
        Static lobjWhereZero As New StringBuilder

        lobjSQL.Clear()
        lobjFields.Clear()
        lobjGByFields.Clear()
        lobjWhere.Clear()
        lobjWhereZero.Clear()

        Dim strChar As String = Nothing

        Dim lFieldName As String

        Dim blnBreak As Boolean = False

        ' Fixed values with a negative IsSet are flagged Ignore_Invalid, and blnBreak records
        ' whether the request contains any breakdown characteristic; the scan stops at the first
        ' breakdown found.
        For Each lCV As CharVal In aFixed
            If lCV.IsSet < 0 Then
                lCV.Flag = MyGlobals.FlagUseMatchesType.Ignore_Invalid
            End If
            blnBreak = m_CharDefs.GetAspectDefinition(lCV.CharId, False).IsBreakdown

            If blnBreak Then
                Exit For
            End If
        Next

        ' The list is scanned only when the fixed values held no breakdown characteristic.
        If Not blnBreak Then

            For Each lCV As CharVal In aCharValList.GetAllCharVals
                If lCV.IsSet < 0 Then
                    lCV.Flag = MyGlobals.FlagUseMatchesType.Ignore_Invalid
                End If
                blnBreak = m_CharDefs.GetAspectDefinition(lCV.CharId, False).IsBreakdown
                If blnBreak Then
                    Exit For
                End If
            Next

        End If

        '*-- All not fixed values
        For Each l_CharVal As CharVal In aCharValList.GetAllCharVals.Where(Function(p) p.Flag <> MyGlobals.FlagUseMatchesType.Ignore_Invalid)

            If String.Compare(l_CharVal.CharId, "KEYFIG", StringComparison.InvariantCulture) <> 0 Then

                ' strChar holds the previous characteristic, so consecutive values of the same
                ' characteristic add its column only once. Columns are prepended to the select
                ' list but appended to the Group By list.
                If String.Compare(l_CharVal.CharId, strChar, StringComparison.InvariantCulture) <> 0 Then

                    lFieldName = l_CharVal.CharIdAccess
                    If Not String.IsNullOrEmpty(lFieldName) Then
                        If lobjFields.Length > 0 Then
                            lobjFields.Insert(0, ",")
                        End If
                        Dim lStr As String
                        lStr = String.Format(CultureInfo.InvariantCulture, "[{0}]", lFieldName)

                        lobjFields.Insert(0, lStr)

                        If lobjGByFields.Length > 0 Then
                            lobjGByFields.Append(",")
                        End If
                        lobjGByFields.AppendFormat(CultureInfo.InvariantCulture, "[{0}]", lFieldName)
                    End If
                    strChar = l_CharVal.CharId
                End If

            Else
                '*-- No multiple unbounded key figure
                If Not l_CharVal.HasSetItem Then
                    '*-- quant value is requested
                    If l_CharVal.IsSet = 0 Then
                        Dim l_KeyFig As MyGlobals.KeyFig
                        ' With the key-figure flag, FieldTranslate turns an unknown key figure
                        ' into an invalid key-figure value error.
                        lFieldName = FieldTranslate(l_CharVal.ValueId, True)
                        If lobjFields.Length > 0 Then
                            lobjFields.Append(",")
                        End If
                        lobjFields.AppendFormat(CultureInfo.InvariantCulture, "Sum([{0}]) as [{1}]", lFieldName, l_CharVal.ValueId)
                        If lobjWhereZero.Length > 0 Then
                            lobjWhereZero.Append(" OR ")
                        End If
                        lobjWhereZero.AppendFormat(CultureInfo.InvariantCulture, "[{0}] <> 0", lFieldName)
                        '*-- This is a TEMP fix because otherwise we would include both FrCu1 and Preisindex
                        l_KeyFig = m_KeyDefs.SingleOrDefault(Function(p) String.Compare(p.CharId, l_CharVal.ValueId, StringComparison.InvariantCulture) = 0)
                        ' When the key figure has a unit column, First() of that column is
                        ' prepended as [id$UNIT] with a trailing comma, which ComputeUnit later
                        ' reads; the comma is valid because a Sum column was appended just before.
                        If Not l_KeyFig Is Nothing AndAlso Not String.IsNullOrEmpty(l_KeyFig.Unit) Then
                            Dim lTmpStr As String
                            lTmpStr = String.Format(CultureInfo.InvariantCulture, "First([{0}]) as [{1}$UNIT],", l_KeyFig.Unit, l_CharVal.ValueId)
                            lobjFields.Insert(0, lTmpStr)
                        End If
                    End If

                    '*-- there are set items behind
                Else
                    For Each lCVSI As CharVal In l_CharVal.SetItems

                        Dim l_KeyFig As MyGlobals.KeyFig
                        lFieldName = FieldTranslate(lCVSI.ValueId, True)
                        If lobjFields.Length > 0 Then
                            lobjFields.Append(", ")
                        End If
                        lobjFields.AppendFormat(CultureInfo.InvariantCulture, "Sum([{0}]) as [{1}]", lFieldName, lCVSI.ValueId)
                        l_KeyFig = m_KeyDefs.SingleOrDefault(Function(p) String.Compare(p.CharId, lCVSI.ValueId, StringComparison.InvariantCulture) = 0)
                        If Not l_KeyFig Is Nothing AndAlso Not String.IsNullOrEmpty(l_KeyFig.Unit) Then
                            Dim lTmpStr As String
                            lTmpStr = String.Format(CultureInfo.InvariantCulture, "First([{0}]) as [{1}$UNIT],", l_KeyFig.Unit, lCVSI.ValueId)
                            lobjFields.Insert(0, lTmpStr)
                        End If

                    Next
                End If

            End If

        Next

        '*-- Ok, create the where clause
        '*-- All other not fixed variable characteristics
        For Each c As CAspectDefinition.CCharDefinitionAccess In m_CharDefs.AspectDefinitions

            Dim blnFixed As Boolean

            ' Aspect characteristics that are neither fixed nor requested are handled here. A
            ' breakdown characteristic, when the request has none, is restricted to the values
            ' NNNN and XXXX. Any other characteristic except KEYFIG that is not summable makes the
            ' request invalid.
            strChar = c.CharId

            blnFixed = aFixed.Any(Function(p) String.Compare(p.CharId, strChar, StringComparison.InvariantCulture) = 0)

            If Not blnFixed Then

                blnFixed = aCharValList.ContainsKey(strChar)

            End If

            If Not blnFixed Then

                If c.IsBreakdown AndAlso Not blnBreak Then
                    If lobjWhere.Length > 0 Then
                        lobjWhere.Append(" AND ")
                    End If
                    lobjWhere.Append(FieldTranslate(strChar))
                    lobjWhere.Append(" IN (""NNNN"", ""XXXX"")")

                    '*-- No breakdown, variable character -> not allowed if not summable
                ElseIf String.Compare(c.CharId, "KEYFIG", StringComparison.InvariantCulture) <> 0 Then
                    If Not c.IsSummable Then
                        Throw New CSAPConsAccessException With _
                        {.ErrorCode = CSAPConsAccessException.ERR_CAS_CHAR_IS_NOT_SUMMABLE, _
                         .Parameter = c.Description}

                    End If
                End If

            End If
        Next

        ' Fixed single values under Use_Unknown_NoMatch are also returned as First() columns named
        ' by their Access field, matching the equality conditions added further down.
        For Each l_CharVal As CharVal In aFixed

            If String.Compare(l_CharVal.CharId, "KEYFIG", StringComparison.InvariantCulture) <> 0 AndAlso _
                l_CharVal.Flag = MyGlobals.FlagUseMatchesType.Use_Unknown_NoMatch AndAlso _
                                l_CharVal.HasSetItem = False AndAlso _
                                String.IsNullOrEmpty(l_CharVal.ValueId) = False Then

                lFieldName = FieldTranslate(l_CharVal.CharId)

                If Not String.IsNullOrEmpty(lFieldName) Then
                    If lobjFields.Length > 0 Then
                        lobjFields.Append(",")
                    End If
                    lobjFields.AppendFormat(CultureInfo.InvariantCulture, "First(filc_db.[{0}]) as {0}", l_CharVal.CharIdAccess)
                End If

            End If
        Next

        '*-- Determine the fields to Select
        If lobjFields.Length = 0 Then
            ' Without columns there is nothing to query, and callers get an empty string instead
            ' of SQL.
            Return String.Empty
        End If

        Dim bMultBind As Boolean

        bMultBind = False

        lobjSQL.AppendFormat(CultureInfo.InvariantCulture, "Select {0}", lobjFields.ToString)

        '*-- add $INVERT field
        Select Case aSignHandling
            ' The $INVERT column is False for NORMAL, true per group when the first sign value is
            ' "-" for INVERT, and True for every other handling.
            Case SignHandlingType.NORMAL
                lobjSQL.Append(", False as [$INVERT]")
            Case SignHandlingType.INVERT
                lobjSQL.Append(", FIRST(sign) = ""-"" as [$INVERT]")
            Case Else
                lobjSQL.Append(", True as [$INVERT]")
        End Select

        lobjSQL.AppendLine()

        lobjSQL.Append("From FILC_DB Where ")

        '*-- now for the where clause
        If lobjWhereZero.Length > 0 Then
            If lobjWhere.Length > 0 Then
                lobjWhere.Append(" AND ")
            End If
            lobjWhere.AppendFormat(CultureInfo.InvariantCulture, "({0} OR KzSp = ""*"")", lobjWhereZero.ToString)
        End If

        If lobjWhere.Length > 0 Then
            lobjSQL.Append(lobjWhere.ToString)
            ' bMultBind records whether a condition already exists, which decides whether the next
            ' condition needs a leading AND.
            bMultBind = True
        End If
        '*-- Process all unfixed variable characteristics

        For Each l_CharVal As CharVal In aFixed
            If String.Compare(l_CharVal.CharId, "KEYFIG", StringComparison.InvariantCulture) <> 0 Then
                If l_CharVal.Flag = MyGlobals.FlagUseMatchesType.Use_Unknown_NoMatch Then
                    If l_CharVal.HasSetItem = False AndAlso Not String.IsNullOrEmpty(l_CharVal.ValueId) Then
                        lFieldName = FieldTranslate(l_CharVal.CharId)
                        If Not String.IsNullOrEmpty(lFieldName) Then
                            If bMultBind Then
                                lobjSQL.Append(" AND ")
                            End If
                            ' Each fixed single value becomes an equality on its Access field,
                            ' with the value quoted.
                            lobjSQL.AppendFormat(CultureInfo.InvariantCulture, "[{0}] = ""{1}""", l_CharVal.CharIdAccess, QuoteValue(l_CharVal.ValueId))
                            bMultBind = True
                        End If
                    End If
                End If
            End If
        Next


        Dim bFirst As Boolean = True
        Dim strTmp As String = String.Empty

        '*-- Process all unfixed variable characteristics
        For Each l_CharVals As KeyValuePair(Of String, IList(Of CharVal)) In aCharValList

            ' For each characteristic of the list, an IN list is built from its values.
            ' Aliased_Matches values count only until the first Use_Unknown_NoMatch value appears;
            ' at that point the collected list is reset, so any Use_Unknown_NoMatch value leaves
            ' only those values restricting the column. The column name is taken from the last
            ' value processed.
            lobjWhere.Clear()
            lobjWhereZero.Clear()

            strChar = l_CharVals.Key

            If String.Compare(strChar, "KEYFIG", StringComparison.InvariantCulture) <> 0 Then

                For Each l_CharVal As CharVal In l_CharVals.Value.Where(Function(p) p.Flag <> MyGlobals.FlagUseMatchesType.Ignore_Invalid)

                    If Not String.IsNullOrEmpty(l_CharVal.CharIdAccess) Then

                        strTmp = l_CharVal.CharIdAccess

                        If l_CharVal.Flag = MyGlobals.FlagUseMatchesType.Use_Unknown_NoMatch Then
                            If bFirst = True Then
                                bFirst = False
                                lobjWhere.Clear()
                            End If
                        End If

                        If l_CharVal.Flag = MyGlobals.FlagUseMatchesType.Use_Unknown_NoMatch OrElse _
                            (l_CharVal.Flag = MyGlobals.FlagUseMatchesType.Aliased_Matches AndAlso _
                             bFirst <> False) Then

                            If Not String.IsNullOrEmpty(l_CharVal.ValueId) Then
                                If lobjWhere.Length > 0 Then
                                    lobjWhere.Append(",")
                                End If
                                lobjWhere.AppendFormat(CultureInfo.InvariantCulture, """{0}""", QuoteValue(l_CharVal.ValueId))
                            End If

                        End If

                    End If

                Next

                If lobjWhere.Length > 0 _
                    OrElse lobjWhereZero.Length > 0 Then
                    If bMultBind Then
                        lobjSQL.Append(" AND ")
                    End If

                    lobjSQL.Append(" ( ")

                    bMultBind = True

                    If lobjWhere.Length > 0 Then
                        lobjSQL.AppendFormat(CultureInfo.InvariantCulture, "[{0}] in ({1})", strTmp, lobjWhere.ToString)
                    End If

                    If lobjWhereZero.Length > 0 Then
                        If lobjWhere.Length > 0 Then
                            lobjSQL.Append(" OR ")
                        End If
                        lobjSQL.Append(lobjWhereZero.ToString)
                    End If

                    lobjSQL.Append(")")

                End If
                ' Reset so that the next characteristic starts accepting aliased values again.
                bFirst = True
            End If

        Next

        ' Without any condition, the Where clause gets True so the statement remains valid.
        If Not bMultBind Then
            lobjSQL.Append("True ")
        End If

        '*-- Finally build the group by clause
        If lobjGByFields.Length > 0 Then
            lobjSQL.AppendFormat(CultureInfo.InvariantCulture, "Group By {0}", lobjGByFields.ToString)
        End If

        Return lobjSQL.ToString

    End Function

    ''' <summary>
    ''' Sets the [PUSER] parameter of a stored query to the logged-on user name and stops at the
    ''' first match; a query without that parameter is left unchanged.
    ''' </summary>
    Friend Sub AddStdParameter(ByVal aQuery As Microsoft.Office.Interop.Access.Dao.QueryDef)

        If aQuery Is Nothing Then
            Throw New ArgumentNullException("aQuery", "Parameter aQuery is nothing.")
        End If

        For Each l_Parm As Microsoft.Office.Interop.Access.Dao.Parameter In aQuery.Parameters

            If String.Compare(l_Parm.Name, "[PUSER]", StringComparison.InvariantCulture) = 0 Then
                l_Parm.Value = m_UserName
                Return
            End If

        Next

    End Sub

    ''' <summary>
    ''' Binds each dependency value to the query parameter named P followed by the normalized
    ''' characteristic id, after NormalizeInput converts the value for that characteristic. A
    ''' binding whose parameter the query lacks raises a COM error, which is ignored. The user
    ''' parameter is always set afterwards, and with a Nothing binding list only the user is bound.
    ''' </summary>
    Friend Sub BindDependents(ByVal aQuery As Microsoft.Office.Interop.Access.Dao.QueryDef, ByVal aDepBind As IEnumerable(Of CCharIdValueId))

        If aQuery Is Nothing Then
            Throw New ArgumentNullException("aQuery", "Parameter aQuery is nothing.")
        End If

        If Not aDepBind Is Nothing Then

            For Each l_DepBind As CCharIdValueId In aDepBind
                Dim l_Param As String
                Dim l_Value As String

                Try
                    l_Param = "P" & MyGlobals.NormalizeID(l_DepBind.CharId)
                    l_Value = MyGlobals.NormalizeInput(Me, l_DepBind.ValueId, MyGlobals.NormalizeID(l_DepBind.CharId))

                    aQuery.Parameters(l_Param).Value = l_Value
                Catch ex As System.Runtime.InteropServices.COMException
                    ' ignore nonexistent parameters named "P" & l_DepBind.CharId
                End Try
            Next

        End If

        AddStdParameter(aQuery)

    End Sub

    ''' <summary>
    ''' Fetches the program text for aID and replaces every "&amp;" together with the one character
    ''' after it by aParam; for example, Value &amp;1 missing with X gives Value X missing. The
    ''' search resumes after the inserted text, so an "&amp;" inside aParam is not replaced again. A
    ''' missing text returns aID itself, which ProcessError uses to detect it.
    ''' </summary>
    Friend Function R3Message(ByVal aID As String, Optional ByVal aParam As String = Nothing) As String

        Dim lMsg As String
        Dim lIdx As Integer

        lMsg = GetProgramText(aID)
        If lMsg.EndsWith("TEXT_NOT_FOUND", StringComparison.InvariantCultureIgnoreCase) Then
            Return aID
        End If

        If Not String.IsNullOrEmpty(aParam) Then
            lIdx = 0

            Do
                lIdx = lMsg.IndexOf("&", lIdx, StringComparison.InvariantCulture)
                If lIdx <> -1 Then
                    lMsg = lMsg.Substring(0, lIdx) & aParam & lMsg.Substring(lIdx + 2)
                    lIdx += aParam.Length
                End If

            Loop While lIdx <> -1
        End If

        Return lMsg

    End Function
    ''' <summary>
    ''' Maps an access exception to user text. Each error code has a program text id, filled with
    ''' the exception parameter where one applies. When that text is missing, R3Message returns the
    ''' id unchanged and a fixed English constant is returned instead. Invalid dependent
    ''' characteristics and incomplete bindings share one text, and unknown codes produce Error, the
    ''' code and the exception message.
    ''' </summary>
    Friend Function ProcessError(ByVal aError As CSAPConsAccessException) As String

        Dim lErrorText As String

        Select Case aError.ErrorCode

            Case CSAPConsAccessException.ERR_CAS_INVALID_CHARACTERISTIC
                lErrorText = R3Message("ZIC", aError.Parameter)
                If lErrorText = "ZIC" Then
                    Return "CHARACTERISTIC_NOT_FOUND"
                Else
                    Return lErrorText
                End If
            Case CSAPConsAccessException.ERR_CAS_INVALID_ASPECT
                lErrorText = R3Message("ZIA", aError.Parameter)
                If lErrorText = "ZIA" Then
                    Return "ASPECT_NOT_FOUND"
                Else
                    Return lErrorText
                End If

            Case CSAPConsAccessException.ERR_CAS_INVALID_ATTRIB
                lErrorText = R3Message("ZIT", aError.Parameter)
                If lErrorText = "ZIT" Then
                    Return "ATTRIBUTE_NOT_FOUND"
                Else
                    Return lErrorText
                End If

            Case CSAPConsAccessException.ERR_CAS_INVALID_HIERARCHY
                lErrorText = R3Message("ZIH", aError.Parameter)
                If lErrorText = "ZIH" Then
                    Return "HIERARCHY_NOT_FOUND"
                Else
                    Return lErrorText
                End If

            Case CSAPConsAccessException.ERR_CAS_CHAR_IS_NOT_SUMMABLE
                lErrorText = R3Message("ZNS", aError.Parameter)
                If lErrorText = "ZNS" Then
                    Return "NON_SUMMABLE_CHAR"
                Else
                    Return lErrorText
                End If

            Case CSAPConsAccessException.ERR_CAS_AMBIGOUS_SIGNHANDLING
                lErrorText = R3Message("ZSA", Nothing)
                If lErrorText = "ZSA" Then
                    Return "INCONSISTENT_SIGN_HANDLING"
                Else
                    Return lErrorText
                End If
            Case CSAPConsAccessException.ERR_CAS_INVALID_SET
                lErrorText = R3Message("ZIM", aError.Parameter)
                If lErrorText = "ZIM" Then
                    Return "SET_NOT_FOUND"
                Else
                    Return lErrorText
                End If
            Case CSAPConsAccessException.ERR_CAS_INVALID_CHAR_VALUE
                lErrorText = R3Message("ZIV", aError.Parameter)
                If lErrorText = "ZIV" Then
                    Return "CHARACTERISTIC_VALUE_NOT_FOUND"
                Else
                    Return lErrorText
                End If

            Case CSAPConsAccessException.ERR_CAS_INVALID_X_HEADER
                lErrorText = R3Message("ZIX", Nothing)
                If lErrorText = "ZIX" Then
                    Return "INVALID_X_HEADER"
                Else
                    Return lErrorText
                End If

            Case CSAPConsAccessException.ERR_CAS_INVALID_Y_HEADER
                lErrorText = R3Message("ZIY", Nothing)
                If lErrorText = "ZIY" Then
                    Return "INVALID_Y_HEADER"
                Else
                    Return lErrorText
                End If
            Case CSAPConsAccessException.ERR_CAS_INVALID_DEP_CHAR, CSAPConsAccessException.ERR_CAS_INCOMPLETE_BINDING
                lErrorText = R3Message("ZIB", Nothing)
                ' ZZ045 = Dependent characteristic not specified
                If lErrorText = "ZIB" Then
                    Return "DEPENDENT_NOT_SPECIFIED"
                Else
                    Return lErrorText
                End If

            Case CSAPConsAccessException.ERR_CAS_NO_KEYFIG
                lErrorText = R3Message("ZNK", Nothing)
                If lErrorText = "ZNK" Then
                    Return "NO_KEYFIGURE"
                Else
                    Return lErrorText
                End If

            Case CSAPConsAccessException.ERR_CAS_MISSING_UNIT
                lErrorText = R3Message("ZMU", aError.Parameter)
                If lErrorText = "ZMU" Then
                    Return "MISSING_UNIT"
                Else
                    Return lErrorText
                End If
            Case Else
                Return "Error " & aError.ErrorCode & ": " & aError.Message
        End Select

    End Function

    ''' <summary>
    ''' Returns the number of decimals valid for the passed unit
    ''' </summary>
    ''' <param name="aUnit"></param>
    ''' <returns></returns>
    Friend Function GetDecimals(ByVal aUnit As String) As Integer

        ' Nine-slot cache mapping units to decimals, with a used flag per slot. lIdx persists
        ' between calls, so a lookup starts where the last one ended and wraps from 8 back to 0,
        ' and a hit sets the slot's flag.
        Static lUnitCache(8) As String
        Static lDecimals(8) As Integer
        Static lLastUsed(8) As Boolean
        Static lIdx As Integer

        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

        Dim lDec As Integer = 0

        Dim iy As Integer

        ' An empty unit gets 3 decimals without any lookup.
        If aUnit = String.Empty Then
            Return 3

        Else
            For iy = 0 To 8
                If lUnitCache(lIdx) = aUnit Then
                    lLastUsed(lIdx) = True
                    Return lDecimals(lIdx)

                Else
                    lIdx = lIdx + 1
                    If lIdx = 9 Then
                        lIdx = 0
                    End If
                End If
            Next

            ' On a cache miss, the GAXL_DECIMALS query is searched for the unit; units that are
            ' not listed also get 3 decimals.
            rs = OpenQuery("GAXL_DECIMALS", m_Database).OpenRecordset
            rs.FindFirst("value = """ & QuoteValue(aUnit) & """")
            If Not rs.NoMatch Then
                lDec = GetInt32(rs.Fields("decimals"))

            End If


            If rs.NoMatch Then
                lDec = 3
            End If
            rs.Close()
            ' Insertion advances from the current slot, clearing used flags as it passes, and
            ' takes the first slot whose flag was already clear, so recently read units survive
            ' one more round.
            For iy = 0 To 8
                lIdx = lIdx + 1
                If lIdx = 9 Then
                    lIdx = 0
                End If
                If lLastUsed(lIdx) = False Then
                    lUnitCache(lIdx) = aUnit
                    lLastUsed(lIdx) = True
                    lDecimals(lIdx) = lDec
                    Exit For
                Else
                    lLastUsed(lIdx) = False
                End If
            Next

            Return lDec
        End If

    End Function

    ''' <summary>
    ''' Returns, through the ByRef arguments, the replacement characteristic and type of the first
    ''' alias that matches both the characteristic and the value type, or empty strings when no
    ''' alias matches.
    ''' </summary>
    Friend Sub GetAliases(ByVal aCharId As String, ByVal aTypeID As String, ByRef aNewChar As String, ByRef aNewType As String)
        aNewChar = String.Empty
        aNewType = String.Empty
        For Each s As MyGlobals.CharAlias In m_Aliases
            If String.Compare(s.CharId, aCharId, StringComparison.InvariantCulture) = 0 _
                AndAlso String.Compare(s.TypeId, aTypeID, StringComparison.InvariantCulture) = 0 Then
                aNewChar = s.NewId
                aNewType = s.NewType
                Exit For
            End If
        Next

    End Sub


    ' (ITDEV-000093)
    Friend Function GetCompChar(aCharId As String) As String

        ' One-entry memo, so repeated calls for the same characteristic skip the search. The
        ' result is the dependent characteristic declared for aCharId, or an empty string when
        ' there is none; SingleOrDefault throws if the characteristic has several dependency
        ' entries.
        Static sLastChar As String
        Static sLastCompChar As String
        If String.Compare(sLastChar, aCharId, StringComparison.InvariantCulture) <> 0 Then
            Dim lDepChar As CDepCharDefinition

            lDepChar = m_DependentChar.DepChars.SingleOrDefault(Function(p) String.Compare(p.CharId, aCharId, StringComparison.InvariantCulture) = 0)
            sLastChar = aCharId
            If lDepChar Is Nothing Then
                sLastCompChar = String.Empty
            Else
                sLastCompChar = lDepChar.DepCharId
            End If
        End If
        Return sLastCompChar

    End Function

#End Region


End Class
