''' <summary>
''' Plain holder for one discovered value. Setters store whatever they are given, so nothing ties
''' Controllable to MaxLevel or Accept to Reject.
''' </summary>
Class xAPDevice
    ''' <summary>
    ''' Both flags start False, so a new value is neither listed nor rejected until one is set.
    ''' </summary>
    Private bAccept As Boolean = False
    Private bReject As Boolean = False
    Private sSource As String = ""
    Private sKey As String = ""
    Private bControllable As Boolean = False
    Private sSection As String = ""
    ''' <summary>
    ''' Holds -1 until Ref is set, so -1 means no HomeSeer index has been assigned yet.
    ''' </summary>
    Private iRef As Integer = -1
    ''' <summary>
    ''' Values count as numeric unless told otherwise.
    ''' </summary>
    Private bNumeric As Boolean = True
    ''' <summary>
    ''' Kept as text, and empty until set, even on a controllable device.
    ''' </summary>
    Private sMaxLevel As String = ""

    'The parent of this device/value	
    Public Property ParentSource As String
        Get
            Return sSource
        End Get
        Set(value As String)
            sSource = value
        End Set
    End Property

    'The xAP Section of this device/value	
    Public Property Section As String
        Get
            Return sSection
        End Get
        Set(value As String)
            sSection = value
        End Set
    End Property

    'Is this a string or numeric variable	
    Public Property Numeric As Boolean
        Get
            Return bNumeric
        End Get
        Set(value As Boolean)
            bNumeric = value
        End Set
    End Property

    'Should we add it to the Hardware Tab	
    Public Property Accept As Boolean
        Get
            Return bAccept
        End Get
        Set(value As Boolean)
            bAccept = value
        End Set
    End Property

    'Should we reject it completely	
    Public Property Reject As Boolean
        Get
            Return bReject
        End Get
        Set(value As Boolean)
            bReject = value
        End Set
    End Property

    'Can this device control external devices?	
    Public Property Controllable As Boolean
        Get
            Return bControllable
        End Get
        Set(value As Boolean)
            bControllable = value
        End Set
    End Property

    'The key it can be reached in in the device list	
    Public Property DeviceKey As String
        Get
            Return sKey
        End Get
        Set(value As String)
            sKey = value
        End Set
    End Property

    'What is the index for this device in HomeSeer, set new device feats to this so they line up	
    Public Property Ref As Integer
        Get
            Return iRef
        End Get
        Set(value As Integer)
            iRef = value
        End Set
    End Property

    'If this device supports multiple levels what are they, required if Controllable	
    Public Property MaxLevel As String
        Get
            Return sMaxLevel
        End Get
        Set(value As String)
            sMaxLevel = value
        End Set
    End Property

End Class
