Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' BinaryFormatter writes the private fields by name, so renaming them breaks reading strings made
''' by Serialise.
''' </summary>
<Serializable()> Public Class LoggingMessage

#Region "Enumerators & Structures"

    ''' <summary>
    ''' Values are the three hex digits of a recorder message; ParseRecorderMessage accepts only
    ''' codes from NewSegment to GetMetadata.
    ''' </summary>
    Public Enum MessageType
        'Control library messages
        NewSegment = &H102                  'Supplies ID of new capture segment
        NonFatalError = &H103               'Indicates a transitory report of failure
        FatalError = &H104                  'Indicates a report of fatal failure, will typically result in recorder instance exit
        MFError = &H105                     'Indicates an error reported to the control library from the Media Foundation layer
        AudioDeviceDisconnected = &H106     'Indicates a disconnection of an audio device
        DiskAccessError = &H109             'Indicates a file system access failure
        ExclusiveModeOverride = &H111       'Indicates disconnection from an audio device, due to another application taking exclusive control. Not raised for operations where control library enters exclusive mode itself.
        RecordingStarted = &H112            'Indicates successful start of recording series of segments
        RecordingStopped = &H113            'Indicates normal or abnormal stoppage of recording series of segments
        PeakMeterInfo = &H114               'Indicates the current peak of the audio stream of a capture line.
        StreamMetadataChanged = &H115       'Indicates a change to the stream metadata

        'Textual message types
        TextMessage = &HF05                 'Records details of an event
        GetMetadata = &HF07                 'Addresses a metadata request to the client by the recorder engine


    End Enum

#End Region

#Region "Local Variables"
    Private _LogReference As Integer
    Private _MessagePrefix As String
    Private _MessageID As MessageType
    Private _MessageText As String
    Private _Timestamp As Date
#End Region

#Region "Public Properties"
    Public Property LogReference() As Integer
        Get
            Return _LogReference
        End Get
        Set(ByVal value As Integer)
            _LogReference = value
        End Set
    End Property

    Public Property MessagePrefix() As String
        Get
            Return _MessagePrefix
        End Get
        Set(ByVal value As String)
            _MessagePrefix = value
        End Set
    End Property

    Public Property MessageID() As MessageType
        Get
            Return _MessageID
        End Get
        Set(ByVal value As MessageType)
            _MessageID = value
        End Set
    End Property

    Public Property MessageText() As String
        Get
            Return _MessageText
        End Get
        Set(ByVal value As String)
            _MessageText = value
        End Set
    End Property

    Public Property Timestamp() As Date
        Get
            Return _Timestamp
        End Get
        Set(ByVal value As Date)
            _Timestamp = value
        End Set
    End Property

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Timestamp is local time when the object is made, not a time sent by the recorder.
    ''' </summary>
    Public Sub New()
        'Assume default prefix
        Me.MessagePrefix = "BRML5"
        Me.Timestamp = Now
    End Sub
    Public Sub New(ByRef type As MessageType, ByRef message As String)
        Me.MessagePrefix = "BRML5"
        Me.MessageID = type
        Me.MessageText = message
        Me.Timestamp = Now
    End Sub


#End Region

#Region "Event Classes"
    Public Class LoggingMessageEventArgs
        Inherits EventArgs
        Public Message As LoggingMessage
        Public Sub New(ByRef objMessage As LoggingMessage)
            Me.Message = objMessage
        End Sub
    End Class

#End Region

#Region "Serialisation Helpers"
    'Restricts deserialisation to the types a logging message is made of
    Private Class LoggingMessageBinder
        Inherits Runtime.Serialization.SerializationBinder

        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            ' Types are matched by full name only; the assembly name is ignored.
            Dim allowed As Type() = {GetType(LoggingMessage), GetType(MessageType), GetType(String), GetType(Date), GetType(Integer)}
            For Each allowedType As Type In allowed
                If allowedType.FullName = typeName Then Return allowedType
            Next
            Throw New Runtime.Serialization.SerializationException("Unexpected type in logging message: " & typeName)
        End Function
    End Class

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Expected layout is five prefix characters, one skipped character, three hex digits, one
    ''' skipped character, then the text. For example, "BRML5 102 Seg" gives NewSegment (0x102) with
    ''' text "Seg". The caller's string is changed in place by the cleanup below.
    ''' </summary>
    Public Shared Function ParseRecorderMessage(ByRef str As String) As LoggingMessage
        If String.IsNullOrEmpty(str) Then Return Nothing
        If str.Length < 10 Then Return Nothing

        str = str.Replace(vbNullChar, "").Trim

        'Check for minimum length of message
        If str.Length < 10 Then Return Nothing

        'Check call is intended for this product
        If str.Substring(0, 5).ToUpper <> "BRML5".ToUpper Then Return Nothing

        'Parse call reference
        Dim num As Integer = Convert.ToInt32(str.Substring(6, 3), 16)

        'Validate type reference
        If num < MessageType.NewSegment Or num > MessageType.GetMetadata Then Return Nothing

        'Get message type
        Dim type As LoggingMessage.MessageType = CType(num, MessageType)

        ' The prefix from the input is not kept; the constructor sets "BRML5" again.
        Dim result As New LoggingMessage(type, str.Substring(10))

        num = CInt(type)

        Return result

    End Function

    Public Function Serialise() As String
        Try
            Using objStream As New MemoryStream
                Dim objFormatter As New BinaryFormatter()
                objFormatter.Serialize(objStream, Me)
                ' Deserialise must read this string back with the same single-byte code page, or
                ' the bytes change. Latin-1 maps every byte to one character and back; Encoding.Default
                ' does so only where it is an ANSI code page, and is UTF-8 under Mono.
                Return System.Text.Encoding.GetEncoding(28591).GetString(objStream.GetBuffer)
            End Using
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on any failure, including a result that is not a LoggingMessage.
    ''' </summary>
    Public Shared Function Deserialise(ByRef str As String) As LoggingMessage
        Try
            Using objStream As New MemoryStream(System.Text.Encoding.GetEncoding(28591).GetBytes(str), False)
                Dim objFormatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                ' Any type outside the binder's list raises SerializationException, which ends in
                ' Nothing.
                objFormatter.Binder = New LoggingMessageBinder()
                Return TryCast(objFormatter.Deserialize(objStream), LoggingMessage)
            End Using
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return Nothing
        End Try
    End Function

#End Region

End Class
