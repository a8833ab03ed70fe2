' Stand-in for a control of HomeSeer 2's event editor, as handed to ModifyTriggerUI and
' ModifyActionUI in a Collection: the plug-in places it.

Public Class EventControl
    Public Top As Integer
    Public Left As Integer
    Public Width As Integer
End Class
