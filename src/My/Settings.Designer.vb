Option Strict On
Option Explicit On


Namespace My
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "11.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
        
#Region "Funktion zum automatischen Speichern von My.Settings"
#If _MyType = "WindowsForms" Then
    Private Shared addedHandler As Boolean

    Private Shared addedHandlerLockObject As New Object

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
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
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property dalvirix_bCorrectClosing() As Boolean
            Get
                Return CType(Me("dalvirix_bCorrectClosing"),Boolean)
            End Get
            Set
                Me("dalvirix_bCorrectClosing") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property dalvirix_iLimitMeasurementDuration() As Integer
            Get
                Return CType(Me("dalvirix_iLimitMeasurementDuration"),Integer)
            End Get
            Set
                Me("dalvirix_iLimitMeasurementDuration") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property dalvirix_bAutoSave() As Boolean
            Get
                Return CType(Me("dalvirix_bAutoSave"),Boolean)
            End Get
            Set
                Me("dalvirix_bAutoSave") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property dalvirix_bOrientationCompensation() As Boolean
            Get
                Return CType(Me("dalvirix_bOrientationCompensation"),Boolean)
            End Get
            Set
                Me("dalvirix_bOrientationCompensation") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property dalvirix_iLowPassFilter() As Integer
            Get
                Return CType(Me("dalvirix_iLowPassFilter"),Integer)
            End Get
            Set
                Me("dalvirix_iLowPassFilter") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-1")>  _
        Public Property dalvirix_LastSensor_Type() As Integer
            Get
                Return CType(Me("dalvirix_LastSensor_Type"),Integer)
            End Get
            Set
                Me("dalvirix_LastSensor_Type") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property dalvirix_sCalibrationData() As String
            Get
                Return CType(Me("dalvirix_sCalibrationData"),String)
            End Get
            Set
                Me("dalvirix_sCalibrationData") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("10")>  _
        Public Property dalvirix_iRefreshRate() As Integer
            Get
                Return CType(Me("dalvirix_iRefreshRate"),Integer)
            End Get
            Set
                Me("dalvirix_iRefreshRate") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("500")>  _
        Public Property dalvirix_iFrequencyRange() As Integer
            Get
                Return CType(Me("dalvirix_iFrequencyRange"),Integer)
            End Get
            Set
                Me("dalvirix_iFrequencyRange") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property dalvirix_iFFT() As Integer
            Get
                Return CType(Me("dalvirix_iFFT"),Integer)
            End Get
            Set
                Me("dalvirix_iFFT") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("16")>  _
        Public Property dalvirix_iResolution() As Integer
            Get
                Return CType(Me("dalvirix_iResolution"),Integer)
            End Get
            Set
                Me("dalvirix_iResolution") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property dalvirix_bFullscreen() As Boolean
            Get
                Return CType(Me("dalvirix_bFullscreen"),Boolean)
            End Get
            Set
                Me("dalvirix_bFullscreen") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property dalvirix_sComPort() As String
            Get
                Return CType(Me("dalvirix_sComPort"),String)
            End Get
            Set
                Me("dalvirix_sComPort") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property ter_dDPISetting() As Double
            Get
                Return CType(Me("ter_dDPISetting"),Double)
            End Get
            Set
                Me("ter_dDPISetting") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property ter_sPosition_FormSettings() As String
            Get
                Return CType(Me("ter_sPosition_FormSettings"),String)
            End Get
            Set
                Me("ter_sPosition_FormSettings") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property dalvirix_SaveDir() As String
            Get
                Return CType(Me("dalvirix_SaveDir"),String)
            End Get
            Set
                Me("dalvirix_SaveDir") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.midaRo.My.MySettings
            Get
                Return Global.midaRo.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
