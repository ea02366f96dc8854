' Stand-in for the host's base library SAPConsBase (which cannot be had).
' This file holds SAPConsBase.Configuration: CSettings, which loads the access settings section
' from the running program's exe configuration, the section CAccessConfigSection and its
' element CAccessElement (User and Database).

Imports System.Configuration

Namespace Configuration

  ''' <summary>Reads settings from the running program's configuration file.</summary>
  Public NotInheritable Class CSettings
    Private Const SECTION_NAME As String = "accessSettings"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The access settings section of the running program's exe configuration (&lt;exe&gt;.config),
    ''' added there when missing. Its CurrentConfiguration can be saved.
    ''' </summary>
    Public Shared Function LoadAccessSettings() As CAccessConfigSection
      Dim lConfig As System.Configuration.Configuration =
        ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
      Dim lSection As CAccessConfigSection = DirectCast(lConfig.GetSection(SECTION_NAME), CAccessConfigSection)
      If lSection Is Nothing Then
        lSection = New CAccessConfigSection()
        lConfig.Sections.Add(SECTION_NAME, lSection)
      End If
      lSection.m_Configuration = lConfig
      Return lSection
    End Function
  End Class

  ''' <summary>The access settings section: one access element.</summary>
  Public Class CAccessConfigSection
    Inherits ConfigurationSection

    Friend m_Configuration As System.Configuration.Configuration

    ''' <summary>
    ''' The configuration the section was loaded from. Declared here because Mono's
    ''' ConfigurationElement lacks the public CurrentConfiguration of the .NET Framework.
    ''' </summary>
    Public Shadows ReadOnly Property CurrentConfiguration As System.Configuration.Configuration
      Get
        Return m_Configuration
      End Get
    End Property

    <ConfigurationProperty("access")>
    Public ReadOnly Property AccessElement As CAccessElement
      Get
        Return DirectCast(Me("access"), CAccessElement)
      End Get
    End Property
  End Class

  ''' <summary>User and database of the last logon.</summary>
  Public Class CAccessElement
    Inherits ConfigurationElement

    <ConfigurationProperty("user")>
    Public Property User As String
      Get
        Return DirectCast(Me("user"), String)
      End Get
      Set(ByVal value As String)
        Me("user") = value
      End Set
    End Property

    <ConfigurationProperty("database")>
    Public Property Database As String
      Get
        Return DirectCast(Me("database"), String)
      End Get
      Set(ByVal value As String)
        Me("database") = value
      End Set
    End Property
  End Class

End Namespace
