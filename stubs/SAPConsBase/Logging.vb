' Stand-in for the host's base library SAPConsBase (which cannot be had).
' This file holds SAPConsBase.Logging: the ILog interface the connector logs through and
' CLogManager, which hands on to log4net configured from the application's config file.

Namespace Logging

  ''' <summary>A logger.</summary>
  Public Interface ILog
    ReadOnly Property IsDebugEnabled As Boolean
    ReadOnly Property IsErrorEnabled As Boolean
    ReadOnly Property IsWarnEnabled As Boolean
    Sub Debug(ByVal aMessage As Object)
    Sub Info(ByVal aMessage As Object)
    Sub Warn(ByVal aMessage As Object)
    Sub [Error](ByVal aMessage As Object)
    Sub [Error](ByVal aMessage As Object, ByVal aException As Exception)
  End Interface

  ''' <summary>Gives loggers.</summary>
  Public NotInheritable Class CLogManager
    Private Shared ReadOnly s_Lock As New Object()
    Private Shared s_Configured As Boolean

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The log4net logger of that name. log4net is configured once, from the &lt;log4net&gt;
    ''' section of the running program's config file. Never returns Nothing and never throws:
    ''' if log4net fails, the logger logs nothing.
    ''' </summary>
    Public Shared Function GetLogger(ByVal name As String) As ILog
      Try
        SyncLock s_Lock
          If Not s_Configured Then
            s_Configured = True
            log4net.Config.XmlConfigurator.Configure()
          End If
        End SyncLock
        Return New CLog4NetLogger(log4net.LogManager.GetLogger(name))
      Catch ex As Exception
        Return New CLog4NetLogger(Nothing)
      End Try
    End Function
  End Class

  ''' <summary>Adapter from ILog to a log4net logger (Nothing: logs nothing).</summary>
  Friend NotInheritable Class CLog4NetLogger
    Implements ILog

    Private ReadOnly m_Log As log4net.ILog

    Friend Sub New(ByVal aLog As log4net.ILog)
      m_Log = aLog
    End Sub

    Public ReadOnly Property IsDebugEnabled As Boolean Implements ILog.IsDebugEnabled
      Get
        Return m_Log IsNot Nothing AndAlso m_Log.IsDebugEnabled
      End Get
    End Property

    Public ReadOnly Property IsErrorEnabled As Boolean Implements ILog.IsErrorEnabled
      Get
        Return m_Log IsNot Nothing AndAlso m_Log.IsErrorEnabled
      End Get
    End Property

    Public ReadOnly Property IsWarnEnabled As Boolean Implements ILog.IsWarnEnabled
      Get
        Return m_Log IsNot Nothing AndAlso m_Log.IsWarnEnabled
      End Get
    End Property

    Public Sub Debug(ByVal aMessage As Object) Implements ILog.Debug
      If m_Log IsNot Nothing Then m_Log.Debug(aMessage)
    End Sub

    Public Sub Info(ByVal aMessage As Object) Implements ILog.Info
      If m_Log IsNot Nothing Then m_Log.Info(aMessage)
    End Sub

    Public Sub Warn(ByVal aMessage As Object) Implements ILog.Warn
      If m_Log IsNot Nothing Then m_Log.Warn(aMessage)
    End Sub

    Public Sub [Error](ByVal aMessage As Object) Implements ILog.Error
      If m_Log IsNot Nothing Then m_Log.Error(aMessage)
    End Sub

    Public Sub [Error](ByVal aMessage As Object, ByVal aException As Exception) Implements ILog.Error
      If m_Log IsNot Nothing Then m_Log.Error(aMessage, aException)
    End Sub
  End Class

End Namespace
