Imports System.Runtime.InteropServices

''' <summary>
''' Definition of a callback to recieve recording information from the clsRadio.dll
''' </summary>
''' <remarks>The parameter returned is a NCT-type audit message.</remarks>
Public Class RecorderCallback

    Public Event BaseRecorderMessage(ByVal sender As Object, ByVal e As LoggingMessage.LoggingMessageEventArgs)

    ' Signature method for the callback function 
    Private Delegate Sub CallbackDelegate(ByVal pStr As IntPtr, ByVal pLen As Integer)

    'Declare the variable to be used as the callback 
    Private mDelegate As CallbackDelegate

    Public Sub SetCallback()
        ' Keeping the delegate in a field holds a reference for as long as this object lives. A
        ' delegate handed to native code must not be collected while that code can still call it.
        mDelegate = AddressOf PopulateLogMessage
    End Sub

    Public Sub PopulateLogMessage(ByVal pStr As IntPtr, ByVal pLen As Integer)
        Dim sMsg As String

        ' The string is copied before the buffer is freed. The two steps must stay in this order.
        sMsg = Marshal.PtrToStringAnsi(pStr, pLen)
        ' The callback owns the buffer and frees it, so the sender must have allocated it with
        ' CoTaskMemAlloc and must not free it again.
        Marshal.FreeCoTaskMem(pStr)

        If String.IsNullOrEmpty(sMsg) Then
            'Do not record or raise an event
        Else
            Dim phase As LoggingMessage
            phase = LoggingMessage.ParseRecorderMessage(sMsg)
            ' A message that parses to Nothing raises no event, just like an empty one.
            If phase IsNot Nothing Then RaiseEvent BaseRecorderMessage(Me, New LoggingMessage.LoggingMessageEventArgs(phase))
        End If

    End Sub
End Class
