' Writes timestamped trace lines to a text file in the application's Data folder by adding a
' listener to the shared Trace listeners. StartTrace opens the file and starts the stopwatch,
' WriteTrace adds lines, and StopTrace flushes, detaches and closes it.
Imports System
Imports System.Diagnostics
Imports System.IO

Module WritelogFile
    Private oStopwatch As New System.Diagnostics.Stopwatch
    Private oStream As IO.FileStream
    Private oListener As TextWriterTraceListener

    Private bEnableTrace As Boolean
    Public Property EnableTrace() As Boolean
        Get
            Return bEnableTrace
        End Get
        Set(ByVal value As Boolean)
            bEnableTrace = value
        End Set
    End Property

    Sub StartTrace()
        ' Repeated StartTrace calls are ignored while a stream is open, so only one listener is
        ' added.
        If oStream Is Nothing Then
            ' OpenOrCreate does not truncate, so new lines overwrite an existing file from its
            ' start.
            oStream = New FileStream(App_Path() & hsCommon.slash & "Data" & hsCommon.slash & "draviNor_EventTrace.txt", FileMode.OpenOrCreate)
            oListener = New TextWriterTraceListener(oStream)
            Trace.Listeners.Add(oListener)
            oStopwatch.Start()
        End If
    End Sub

    Sub StopTrace()
        ' Calling StopTrace before StartTrace does nothing.
        If oStream Is Nothing Then Exit Sub

        Trace.Flush()
        Trace.Listeners.Remove(oListener)
        oListener.Dispose()
        oStream.Close()
        oStream = Nothing
        oStopwatch.Stop()
        oStopwatch.Reset()
    End Sub

    ''' <summary>
    ''' Each line holds the current time and the milliseconds elapsed since StartTrace, which stays
    ''' zero while tracing is stopped.
    ''' </summary>
    Sub WriteTrace(ByVal sData As String)
        'write to the file both interactively and when you close
        System.Diagnostics.Trace.WriteLine(Now & vbTab & oStopwatch.ElapsedMilliseconds & vbTab & "| " & sData)
        System.Diagnostics.Trace.Flush()
    End Sub

    Private Function App_Path() As String
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function
End Module
