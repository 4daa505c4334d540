Option Strict On
Option Explicit On


Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to EmailResources.resx.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module EmailResources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("GaldeLio.MLCore5.EmailResources", GetType(EmailResources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        ''' <summary>The RecorderTerminatedEmail template.</summary>
        Friend ReadOnly Property RecorderTerminatedEmail() As String
            Get
                Return ResourceManager.GetString("RecorderTerminatedEmail", resourceCulture)
            End Get
        End Property

        ''' <summary>The ServiceShutdownEmail template.</summary>
        Friend ReadOnly Property ServiceShutdownEmail() As String
            Get
                Return ResourceManager.GetString("ServiceShutdownEmail", resourceCulture)
            End Get
        End Property

        ''' <summary>The LogDeletionCompleteEmail template.</summary>
        Friend ReadOnly Property LogDeletionCompleteEmail() As String
            Get
                Return ResourceManager.GetString("LogDeletionCompleteEmail", resourceCulture)
            End Get
        End Property

        ''' <summary>The DiskSpaceEmail template.</summary>
        Friend ReadOnly Property DiskSpaceEmail() As String
            Get
                Return ResourceManager.GetString("DiskSpaceEmail", resourceCulture)
            End Get
        End Property

        ''' <summary>The SilenceStartedEmail template.</summary>
        Friend ReadOnly Property SilenceStartedEmail() As String
            Get
                Return ResourceManager.GetString("SilenceStartedEmail", resourceCulture)
            End Get
        End Property

        ''' <summary>The RecorderInitialisationFailureEmail template.</summary>
        Friend ReadOnly Property RecorderInitialisationFailureEmail() As String
            Get
                Return ResourceManager.GetString("RecorderInitialisationFailureEmail", resourceCulture)
            End Get
        End Property

        ''' <summary>The LogProcessorErrors template.</summary>
        Friend ReadOnly Property LogProcessorErrors() As String
            Get
                Return ResourceManager.GetString("LogProcessorErrors", resourceCulture)
            End Get
        End Property

        ''' <summary>The LateDABUpdateEmail template.</summary>
        Friend ReadOnly Property LateDABUpdateEmail() As String
            Get
                Return ResourceManager.GetString("LateDABUpdateEmail", resourceCulture)
            End Get
        End Property

        ''' <summary>The ShortFileEmail template.</summary>
        Friend ReadOnly Property ShortFileEmail() As String
            Get
                Return ResourceManager.GetString("ShortFileEmail", resourceCulture)
            End Get
        End Property

        ''' <summary>The LogStoppedLowDiskSpaceEmail template.</summary>
        Friend ReadOnly Property LogStoppedLowDiskSpaceEmail() As String
            Get
                Return ResourceManager.GetString("LogStoppedLowDiskSpaceEmail", resourceCulture)
            End Get
        End Property

        ''' <summary>The GenericEmail template.</summary>
        Friend ReadOnly Property GenericEmail() As String
            Get
                Return ResourceManager.GetString("GenericEmail", resourceCulture)
            End Get
        End Property

        ''' <summary>The LicenseExpiryEmail template.</summary>
        Friend ReadOnly Property LicenseExpiryEmail() As String
            Get
                Return ResourceManager.GetString("LicenseExpiryEmail", resourceCulture)
            End Get
        End Property

        ''' <summary>The SilenceStoppedEmail template.</summary>
        Friend ReadOnly Property SilenceStoppedEmail() As String
            Get
                Return ResourceManager.GetString("SilenceStoppedEmail", resourceCulture)
            End Get
        End Property

        ''' <summary>The LateEPGUpdateEmail template.</summary>
        Friend ReadOnly Property LateEPGUpdateEmail() As String
            Get
                Return ResourceManager.GetString("LateEPGUpdateEmail", resourceCulture)
            End Get
        End Property

    End Module
End Namespace
