' Stand-in for HomeSeer 2's callback object, handed to a plug-in's RegisterCallback: it gives the
' hs object and takes the plug-in's reports (X10, value and IR events, triggers, menus, speech).

Public Class HomeSeerCallback
    Private ReadOnly Host As Host

    Public Sub New(owner As Host)
        Host = owner
    End Sub

    Public Function GetHSIface() As HomeSeerApp
        Return Host.hs
    End Function

    Public Sub RegisterMenu(pluginName As String, menuText As String)
        Host.Print("Menu registered: " & pluginName & " " & menuText)
    End Sub

    Public Sub RegisterProxySpeakPlug(pluginName As String, obj As Object)
        Host.SpeechProxy = obj
    End Sub

    Public Sub UnregisterProxySpeakPlug(pluginName As String)
        Host.SpeechProxy = Nothing
    End Sub

    ''' <summary>An X10 command received by an interface: updates the device as ExecX10 does, without sending.</summary>
    Public Sub X10Event(code As String, housecode As String, command As Object, Optional level As Object = 0, Optional data As Object = 0)
        Dim cmd As Short = Host.CommandNumber(CStr(command))
        Host.Print("X10Event " & code & " " & CStr(command) & " " & CStr(level))
        If cmd >= 0 Then Host.UpdateDevice(code, cmd, CInt(Val(level)))
    End Sub

    Public Sub ValueChangeEvent(code As String, value As Integer)
        Host.hs.SetDeviceValue(code, value)
    End Sub

    Public Sub IREvent(location As Integer)
        Host.Print("IREvent " & location)
    End Sub

    ''' <summary>Runs every event whose plug-in trigger equals the one given.</summary>
    Public Sub CheckTrigger(trigger As String)
        Dim names As New List(Of String)
        SyncLock Host.hs.Events
            For Each e In Host.hs.Events
                If e.pi_trigger = trigger Then names.Add(e.Name)
            Next
        End SyncLock
        For Each n In names
            Host.hs.TriggerEvent(n)
        Next
    End Sub

    ''' <summary>The lowest character code from 91 up that no device uses as its house code.</summary>
    Public Function GetNextFreeIOCode() As Integer
        Dim code As Integer = 91
        Do While Host.hs.Devices.Exists(Function(d) d.hc = Chr(code))
            code += 1
        Loop
        Return code
    End Function
End Class
