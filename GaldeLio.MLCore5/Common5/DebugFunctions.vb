Imports GaldeLio.MLCore5
Imports System.Runtime.CompilerServices

Namespace Global.GaldeLio.MLCore5

    ''' <summary>
    ''' Trace calls that callers make on the trace class in forms its main file does not hold.
    ''' </summary>
    Partial Public Class ___BRDebug

        ''' <summary>
        ''' Appends the exception at the current trace mode.
        ''' </summary>
        Public Shared Sub AppendException(ex As Exception)
            AppendException2(ex)
        End Sub

    End Class

End Namespace

Namespace Global.GaldeLio.Common5

    ''' <summary>
    ''' Trace helpers built on ___BRDebug: the short calls.
    ''' </summary>
    Public Module DebugFunctions

        ''' <summary>
        ''' Records an exception that was caught and handled.
        ''' </summary>
        Public Sub ExceptionCaught(ex As Exception)
            ___BRDebug.AppendException2(ex)
        End Sub

        Public Sub DebugEnter(<CallerMemberName> Optional memberName As String = Nothing, <CallerFilePath> Optional sourceFilePath As String = Nothing)
            ___BRDebug.EnterMethod2(DebugMode.Normal, "", memberName, sourceFilePath)
        End Sub

        Public Sub DebugExit(<CallerMemberName> Optional memberName As String = Nothing, <CallerFilePath> Optional sourceFilePath As String = Nothing)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", memberName, sourceFilePath)
        End Sub

    End Module

    ''' <summary>
    ''' Traces entry to a method when made and its exit when disposed: Using New DebugMethod(Me).
    ''' </summary>
    Public Class DebugMethod
        Implements IDisposable

        Private ReadOnly _Name As String
        Private _Disposed As Boolean

        Public Sub New(owner As Object, <CallerMemberName> Optional memberName As String = Nothing)
            _Name = If(owner Is Nothing, "", owner.GetType.Name & ".") & memberName
            ___BRDebug.Append(___BRDebug.ENTER_PREFIX & _Name, DebugMode.Normal, DebugIndent.Indent)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _Disposed Then Return
            _Disposed = True
            ___BRDebug.Append(___BRDebug.EXIT_PREFIX & _Name, DebugMode.Normal, DebugIndent.Outdent)
        End Sub
    End Class

End Namespace

Namespace Global.GaldeLio.Common5.Extensions

    ''' <summary>
    ''' The trace calls in extension form: DebugMode.Normal.EnterMethod2(""). In a namespace of
    ''' their own so that they don't hide the trace class's members from unqualified calls.
    ''' </summary>
    Public Module DebugModeExtensions

        <Extension>
        Public Sub EnterMethod(mode As DebugMode, message As String)
            ___BRDebug.EnterMethod(mode, message)
        End Sub

        <Extension>
        Public Sub ExitMethod(mode As DebugMode, message As String)
            ___BRDebug.ExitMethod(mode, message)
        End Sub

        <Extension>
        Public Sub EnterMethod2(mode As DebugMode, message As String, <CallerMemberName> Optional memberName As String = Nothing, <CallerFilePath> Optional sourceFilePath As String = Nothing)
            ___BRDebug.EnterMethod2(mode, message, memberName, sourceFilePath)
        End Sub

        <Extension>
        Public Sub ExitMethod2(mode As DebugMode, message As String, <CallerMemberName> Optional memberName As String = Nothing, <CallerFilePath> Optional sourceFilePath As String = Nothing)
            ___BRDebug.ExitMethod2(mode, message, memberName, sourceFilePath)
        End Sub

        <Extension>
        Public Sub AppendException(mode As DebugMode, ex As Exception)
            ___BRDebug.AppendException(mode, ex)
        End Sub

    End Module

End Namespace
