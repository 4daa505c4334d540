Imports GaldeLio.MLCore5
Imports System.Text

Namespace Global.GaldeLio.Common5

    ''' <summary>
    ''' Usage telemetry. No service is reachable and the keys in the code are placeholders, so
    ''' every event, metric and exception is recorded locally in the trace file and sent nowhere.
    ''' </summary>
    Public Module Metrics

        ''' <summary>
        ''' Builds " key=value" for each property, then for each metric, with numbers in invariant
        ''' form. {"a","1"} and {"n",2.5} give " a=1 n=2.5", and two Nothing dictionaries give "".
        ''' </summary>
        Private Function Describe(properties As IDictionary(Of String, String), metrics As IDictionary(Of String, Double)) As String
            Dim sb As New StringBuilder
            If properties IsNot Nothing Then
                For Each p In properties
                    sb.Append(" ").Append(p.Key).Append("=").Append(p.Value)
                Next
            End If
            If metrics IsNot Nothing Then
                For Each m In metrics
                    sb.Append(" ").Append(m.Key).Append("=").Append(m.Value.ToString(Globalization.CultureInfo.InvariantCulture))
                Next
            End If
            Return sb.ToString
        End Function

        Friend Sub Record(kind As String, name As String, properties As IDictionary(Of String, String), metrics As IDictionary(Of String, Double))
            ' One trace line per call, such as "Metrics event: Form1.Saved a=1".
            ___BRDebug.Append("Metrics " & kind & ": " & name & Describe(properties, metrics), DebugMode.Normal)
        End Sub

        Public Sub TrackException(ex As Exception, prompt As String, properties As IDictionary(Of String, String), metrics As IDictionary(Of String, Double))
            ' A Nothing exception records nothing.
            If ex Is Nothing Then Return
            Record("exception", ex.GetType.Name & " (" & prompt & "): " & ex.Message, properties, metrics)
        End Sub

        ''' <summary>
        ''' {"key1", "value1", "key2", "value2", ...} as a dictionary; a trailing odd key gets "".
        ''' </summary>
        Public Function GetPropertiesFromPairsArray(pairs As String()) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)
            If pairs Is Nothing Then Return result
            ' The loop steps in twos. {"a","1","b"} gives a = "1" and b = "", and a repeated key
            ' keeps its last value.
            For i As Integer = 0 To pairs.Length - 1 Step 2
                result(pairs(i)) = If(i + 1 < pairs.Length, pairs(i + 1), "")
            Next
            Return result
        End Function

        ''' <summary>
        ''' Records events and metrics on behalf of one object, named by its type.
        ''' </summary>
        Public Class ObjectWatcher
            Protected ReadOnly Owner As Object
            Private ReadOnly _Started As Date = Date.UtcNow

            Public Sub New(owner As Object)
                Me.Owner = owner
            End Sub

            Protected Overridable ReadOnly Property OwnerName As String
                Get
                    ' With no owner the name is "", so recorded names begin with a bare ".".
                    Return If(Owner Is Nothing, "", Owner.GetType.Name)
                End Get
            End Property

            Public Sub TrackEvent(name As String, properties As IDictionary(Of String, String), metrics As IDictionary(Of String, Double))
                Record("event", OwnerName & "." & name, properties, metrics)
            End Sub

            Public Sub TrackMetric(name As String, value As Double, properties As IDictionary(Of String, String))
                ' The value is stored under the metric's own name. StartupSeconds of 3.2 is
                ' written as "Metrics metric: Main.StartupSeconds StartupSeconds=3.2".
                Record("metric", OwnerName & "." & name, properties, New Dictionary(Of String, Double) From {{name, value}})
            End Sub

            Public Sub ApplicationStartupFinished()
                ' The process start time is converted to UTC before subtracting, so both ends of
                ' the span use the same clock.
                TrackMetric("StartupSeconds", (Date.UtcNow - Process.GetCurrentProcess.StartTime.ToUniversalTime).TotalSeconds, Nothing)
            End Sub
        End Class

        ''' <summary>
        ''' An ObjectWatcher for a form, named by the form.
        ''' </summary>
        Public Class FormWatcher
            Inherits ObjectWatcher

            Public Sub New(form As Form)
                MyBase.New(form)
            End Sub

            Protected Overrides ReadOnly Property OwnerName As String
                Get
                    Dim f = TryCast(Owner, Form)
                    ' A Nothing owner fails TryCast and falls back to the base, giving "".
                    Return If(f Is Nothing, MyBase.OwnerName, f.Name)
                End Get
            End Property
        End Class

    End Module

End Namespace
