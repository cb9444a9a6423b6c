' Holds the user-scoped settings CallUpgrade and DataPath, stored through the
' ApplicationSettingsBase indexer under those names. Default returns one shared instance made when
' the type is first used, while MainForm builds its own instance and calls Upgrade and Save on it.
#Region " Class "
<System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "8.0.0.0")> _
Friend NotInheritable Class Settings
    Inherits System.Configuration.ApplicationSettingsBase

    Public Sub New()
    End Sub

#Region " Methods "
#Region " Watch Process "
    Private Sub SettingChangingEventHandler(ByVal sender As Object, ByVal e As System.Configuration.SettingChangingEventArgs)

    End Sub
    Private Sub SettingsSavingEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)

    End Sub
#End Region
#End Region

#Region " Properties "
    Public Shared ReadOnly Property [Default]() As Settings
        Get
            Return defaultInstance
        End Get
    End Property

    ''' <summary>
    ''' Defaults to True, so a fresh settings store asks the form to run Upgrade once.
    ''' </summary>
    <System.Configuration.DefaultSettingValue("True"), _
     System.Diagnostics.DebuggerNonUserCode(), _
     System.Configuration.UserScopedSetting()> _
    Public Property CallUpgrade() As Boolean
        Get
            Return CType(Me("CallUpgrade"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("CallUpgrade") = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to an empty string, which the form replaces with the Documents folder after an
    ''' upgrade.
    ''' </summary>
    <System.Configuration.UserScopedSetting(), _
     System.Diagnostics.DebuggerNonUserCode(), _
     System.Configuration.DefaultSettingValue("")> _
    Public Property DataPath() As String
        Get
            Return CType(Me("DataPath"), String)
        End Get
        Set(ByVal value As String)
            Me("DataPath") = value
        End Set
    End Property
#End Region

#Region " Members "
    ''' <summary>
    ''' Created once per application domain and passed through SettingsBase.Synchronized before
    ''' being cast back to Settings.
    ''' </summary>
    Private Shared defaultInstance As Settings = CType(System.Configuration.SettingsBase.Synchronized(New Settings()), Settings)
#End Region
End Class
#End Region
