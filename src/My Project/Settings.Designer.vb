Option Strict On
Option Explicit On

Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
        Private Shared addedHandler As Boolean

        Private Shared addedHandlerLockObject As New Object

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
        Private Shared Sub AutoSaveSettings(sender As Global.System.Object, e As Global.System.EventArgs)
            If My.Application.SaveMySettingsOnExit Then
                My.Settings.Save()
            End If
        End Sub
#End If
#End Region

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
#If _MyType = "WindowsForms" Then
                If Not addedHandler Then
                    SyncLock addedHandlerLockObject
                        If Not addedHandler Then
                            AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                            addedHandler = True
                        End If
                    End SyncLock
                End If
#End If
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Arial, 9.75pt")>
        Public Property myFont() As Global.System.Drawing.Font
            Get
                Return CType(Me("myFont"), Global.System.Drawing.Font)
            End Get
            Set
                Me("myFont") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Black")>
        Public Property myForeColor() As Global.System.Drawing.Color
            Get
                Return CType(Me("myForeColor"), Global.System.Drawing.Color)
            End Get
            Set
                Me("myForeColor") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("White")>
        Public Property myBackColor() As Global.System.Drawing.Color
            Get
                Return CType(Me("myBackColor"), Global.System.Drawing.Color)
            End Get
            Set
                Me("myBackColor") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property AutoTransfer() As Boolean
            Get
                Return CType(Me("AutoTransfer"), Boolean)
            End Get
            Set
                Me("AutoTransfer") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Arial, 9.75pt")>
        Public Property TitlebarFont() As Global.System.Drawing.Font
            Get
                Return CType(Me("TitlebarFont"), Global.System.Drawing.Font)
            End Get
            Set
                Me("TitlebarFont") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property Comment() As Boolean
            Get
                Return CType(Me("Comment"), Boolean)
            End Get
            Set
                Me("Comment") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property QSLMSG() As Boolean
            Get
                Return CType(Me("QSLMSG"), Boolean)
            End Get
            Set
                Me("QSLMSG") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property User1() As Boolean
            Get
                Return CType(Me("User1"), Boolean)
            End Get
            Set
                Me("User1") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property User2() As Boolean
            Get
                Return CType(Me("User2"), Boolean)
            End Get
            Set
                Me("User2") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property User3() As Boolean
            Get
                Return CType(Me("User3"), Boolean)
            End Get
            Set
                Me("User3") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property FileName() As String
            Get
                Return CType(Me("FileName"), String)
            End Get
            Set
                Me("FileName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property FileTitle() As String
            Get
                Return CType(Me("FileTitle"), String)
            End Get
            Set
                Me("FileTitle") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")>
        Public Property Location() As Global.System.Drawing.Point
            Get
                Return CType(Me("Location"), Global.System.Drawing.Point)
            End Get
            Set
                Me("Location") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.LookupEQSL.My.MySettings
            Get
                Return Global.LookupEQSL.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
