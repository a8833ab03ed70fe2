' Stand-in for another HomeSeer interface plug-in (an X10 or IR driver) that draviNor passes
' commands through to. It prints every call it gets.

Public Class StandInInterface
    Public Const PluginName As String = "StandInInterface"
    Private ReadOnly Host As Host

    Public Sub New(owner As Host)
        Host = owner
    End Sub

    Private Sub Said(text As String)
        Host.Print(PluginName & " " & text)
    End Sub

    Public Function RegisterCallback(frm As Object) As String
        Said("RegisterCallback")
        Return ""
    End Function

    Public Function InitX10(port As Integer) As String
        Said("InitX10 " & port)
        Return ""
    End Function

    Public Function InitIR(port As Integer) As String
        Said("InitIR " & port)
        Return ""
    End Function

    Public Sub exec(dv As Object, housecode As String, devicecode As String, command As Short, brightness As Short, data1 As Short, data2 As Short)
        Said("exec " & housecode & devicecode & " " & command & " " & brightness & " " & data1 & " " & data2)
    End Sub

    Public Function ExecWait(dv As Object, housecode As String, devicecode As String, command As Short, brightness As Short, data1 As Short, data2 As Short) As Object
        Said("ExecWait " & housecode & devicecode & " " & command & " " & brightness & " " & data1 & " " & data2)
        Return Nothing
    End Function

    Public Sub SetIO(dv As Object, housecode As String, devicecode As String, command As Short, brightness As Short, data1 As Short, data2 As Short)
        Said("SetIO " & housecode & devicecode & " " & command & " " & brightness)
    End Sub

    Public Function PlayIR(location As Integer) As Object
        Said("PlayIR " & location)
        Return Nothing
    End Function

    Public Sub SetZone(zone As Integer)
        Said("SetZone " & zone)
    End Sub

    Public Sub ConfigIR()
        Said("ConfigIR")
    End Sub

    ''' <summary>
    ''' This stub returns fixed counts and flags from these capability members, whereas a real
    ''' interface plug-in reports those of its own hardware.
    ''' </summary>
    Public ReadOnly Property MaxKeys As Short
        Get
            Said("MaxKeys")
            Return 48
        End Get
    End Property

    Public ReadOnly Property MaxDevices As Short
        Get
            Said("MaxDevices")
            Return 8
        End Get
    End Property

    Public ReadOnly Property MaxZones As Short
        Get
            Said("MaxZones")
            Return 4
        End Get
    End Property

    Public ReadOnly Property HasOptions As Boolean
        Get
            Said("HasOptions")
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsIRMatch As Boolean
        Get
            Said("SupportsIRMatch")
            Return False
        End Get
    End Property

    Public Function IRMatchSupport() As Boolean
        Said("IRMatchSupport")
        Return False
    End Function

    Public Function IsMatchable(location As Integer) As Boolean
        Said("IsMatchable " & location)
        Return False
    End Function

    Public ReadOnly Property KeyColor As Integer
        Get
            Said("KeyColor")
            Return 0
        End Get
    End Property

    Public ReadOnly Property KeyLearnable As Boolean
        Get
            Said("KeyLearnable")
            Return False
        End Get
    End Property
End Class
