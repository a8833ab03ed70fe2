''' <summary>
''' Holds one Short value through the read-write Last property, and is exposed to COM under a
''' ProgId.
''' </summary>
<System.Runtime.InteropServices.ProgId("History_NET.History")>
Public Class History
    Private iLast As Short
    Property Last() As Short
        Get
            Last = iLast
        End Get

        Set(ByVal Value As Short)
            iLast = Value

        End Set

    End Property

End Class
