Imports HomeSeerAPI
Imports System.Threading
Imports System.Text

Public Class plugin

    Private sStatusPage As String = "xAP Setup"
    Private StatusPage As New xapASP
    Private WebPage As Object

    Private actions As classes.hsCollection = New classes.hsCollection
    Private action As classes.action = New classes.action
    Private triggers As classes.hsCollection = New classes.hsCollection
    Private trigger As classes.trigger = New classes.trigger
    ' used to store commands for any external program
    Dim Commands As classes.hsCollection = New classes.hsCollection

    Const Pagename As String = "Events"

    Private iLastSetZone As Integer
    Private xapCallbackCollection As New Collection
    Private bBusyWithReceivedMessage As Boolean

    Public Sub New()
        colTrigs_Sync = New SortedList
        colTrigs = SortedList.Synchronized(colTrigs_Sync)
        colActs_Sync = New SortedList
        colActs = SortedList.Synchronized(colActs_Sync)
    End Sub

#Region "Plugin Required Code"

    Private WithEvents oTCPClient As System.Net.Sockets.TcpClient

    Public Function ConfigDevice(ref As Integer, user As String, userRights As Integer, newDevice As Boolean) As String

        ConfigDevice = ""

    End Function

    Public Function ConfigDevicePost(ref As Integer, data As String, user As String, userRights As Integer) As Enums.ConfigDevicePostReturn
        Return Enums.ConfigDevicePostReturn.CallbackOnce

    End Function


    '
    ' Callback Functions for IO
    '

    Public Sub SetIOMulti(colSend As List(Of CAPI.CAPIControl))

        Dim rootSubRef As String = ""
        Dim subRef As String = ""
        Dim devVal As Integer = 0

        Try

            If gDebugLog Then
                xapGlobal.hsWritelogFile("draviNor", "SetIOMulti")
            End If

            For Each ctrl As CAPI.CAPIControl In colSend

                Dim devRef As Integer = ctrl.Ref
                devVal = CInt(ctrl.ControlValue)

                If gDebugLog Then
                    xapGlobal.hsWritelogFile("draviNor", "SetIOMulti Device Ref " & devRef.ToString & "=" & devVal.ToString)
                End If

                XapAppModule.CommandControllableDevice(devRef, devVal)

            Next
        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "SETIOMulti", ex.Message)
        End Try
    End Sub

#End Region

#Region "Plugin Action And Trigger Calls"

    ' *******************************************************************************
    ' #Actions Statement
    ' *******************************************************************************

    Public Function ActionCount() As Integer

        Return 1
        ' Return number of actions this plug-in supports

    End Function

    Default Public ReadOnly Property ActionName(ByVal ActionNumber As Integer) As String
        Get

            Select Case ActionNumber
                Case 1
                    Return "Send Xap Message"
                Case Else
                    Return ""
            End Select

        End Get
    End Property


    Public ReadOnly Property HasTriggers As Boolean
        Get
            '
            ' one or more
            '
            Return True
        End Get
    End Property

    Public Function TriggerCount() As Integer
        '
        ' total of all trigger subs/types
        '
        Return 2
    End Function

    ' *******************************************************************************
    ' #Triggers Statement
    ' *******************************************************************************
    '
    Public ReadOnly Property SubTriggerCount(ByVal TriggerNumber As Integer) As Integer
        Get
            '
            ' sub trigger for the Trigger(TiggerNumber).
            '
            Return 0
        End Get
    End Property
    '
    Public ReadOnly Property TriggerName(ByVal TriggerNumber As Integer) As String
        Get
            '
            ' Trigger(TriggerNumber) , SubTrigger(SubTriggerNumber)
            '
            If TriggerNumber = 1 Then
                Return "xapReceive"
            ElseIf TriggerNumber = 2 Then
                Return "xapTimeout"
            Else
                Return ""
            End If
        End Get
    End Property
    '
    Public ReadOnly Property SubTriggerName(ByVal TriggerNumber As Integer, ByVal SubTriggerNumber As Integer) As String
        Get
            '
            ' subtrigger for first trigger(triggerumber)
            ' sub trigger for the Trigger(TiggerNumber).
            '
            Return ""

        End Get
    End Property


#Region "Action Functions"

    Friend Function ValidTrig(ByVal TrigIn As Integer) As Boolean
        '
        ' determine if the integer value given in the bytTrig is an integer value that is valid
        ' used just to make sure the trigger enumerator boundary is not violated
        '
        If (TrigIn > 0) And (TrigIn < 3) Then Return True
        Return False

    End Function

    Friend Function ValidActionInfo(ByVal ActionInfo As IPlugInAPI.strTrigActInfo) As Boolean
        '
        ' Returns true if the strACtInfo structure has a valid TANumber, SubTriggerNumber, and evRef value
        ' Actions ony have one sub trigger or action and the evref is always garenteed value > 0
        '
        Return (ActionInfo.TANumber = 1) And (ActionInfo.evRef > 0)
    End Function

    '
    ' Creates strAction information from a strTrigActInfo structure. 
    ' Reads the collection for a matching action. No information
    ' is created on the fly, a matching ACTION must already be in the collection before this
    ' function is called
    '

    Friend Structure strAction
        Dim ActObj As classes.MyXapAction
        Dim Result As Boolean
    End Structure

    Friend Structure strTrigger
        Dim WhichTrigger As eTriggerType
        Dim UID As Integer
        Dim TrigObj As Object
        Dim Result As Boolean
    End Structure

    Friend Function ActionFromInfo(ByVal ActionInfo As IPlugInAPI.strTrigActInfo) As strAction

        Dim strKey As String = ""
        Dim ActObj As classes.MyXapAction
        '
        ' just make sure the given action info has a valid action number and a valid subaction 
        '

        '
        ' look for an existing trigger object. 
        ' this will be true unless the application had just restarted and a configured trigger already exists from a previous run.
        '
        strKey = "K" & ActionInfo.UID.ToString

        If colActs Is Nothing = False Then
            '
            ' check for a trigger that has already been created.
            '
            If colActs.ContainsKey(strKey) = True Then
                '
                ' there is already an action object created for the ActionInfo passed in
                ' get a pointer to the action object from the collection
                '
                ActObj = Nothing
                ActObj = colActs.Item(strKey)
                If ActObj Is Nothing = False Then
                    Return New strAction With {.ActObj = ActObj, .Result = True}
                End If


            End If
        End If
        Return New strAction With {.Result = False, .ActObj = Nothing}

    End Function

    Private Function DeSerializeActionObject(ByRef bteIn() As Byte, ByRef ObjOut As classes.MyXapAction) As Boolean
        '
        ' give a reference to a signal object and a pointer to a buffer setting the return value to True
        ' and the buffer is filled with the signal object
        '
        If bteIn Is Nothing Then Return False
        If bteIn.Length < 1 Then Return False
        If ObjOut Is Nothing Then Return False

        Dim objIn As Object
        Dim bf1 As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        '
        ' deserialize the stream of bytes back into an object.
        '
        Try

            ObjOut = Nothing

            Dim inStream As New System.IO.MemoryStream(bteIn)

            objIn = bf1.Deserialize(inStream)          ' this leaves a pointer to a class object having no type

            If objIn Is Nothing Then
                Return False
            End If

            ' returned from here as a type of object
            ' now try to cast as a valid type.
            '

            ObjOut = objIn          ' try to implicitly convert the object to the type of the object on the left

            If ObjOut Is Nothing Then
                Return False
            End If

            Return True

        Catch exCast As InvalidCastException
            Return False

        Catch ex As Exception
            hs.WriteLog("draviNor", "DeserializeActionObject " & ex.Message)
            Return False
        End Try

    End Function

    Private Function SerializeActionObject(ByRef ObjIn As classes.MyXapAction, ByRef bteOut() As Byte) As Boolean
        '
        ' Sets the buffer given to the serialized stream from the object passed
        '
        If ObjIn Is Nothing Then Return False
        Dim ms As New System.IO.MemoryStream
        Dim bf2 As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

        Try
            '
            ' serialize the object into a stream then return the stream information in the bteBuf array of bytes.
            '
            bf2.Serialize(ms, ObjIn)

            ReDim bteOut(ms.Length - 1)

            bteOut = ms.ToArray

            Return True

        Catch ex As Exception
            xapGlobal.hsWritelog("draviNor", "SerializeObject " & ObjIn.ToString & " :" & ex.Message)

            Return False

        End Try

    End Function

    Friend Function ActionFromData(ByRef Data() As Byte) As strAction
        '
        ' give a reference to a signal object and a pointer to a buffer setting the return value to True
        ' and the buffer is filled with the signal object
        '
        Dim ActResult As New strAction With {.Result = False}
        If Data Is Nothing Then Return ActResult
        If Data.Length < 1 Then Return ActResult

        Dim bResult As Boolean = False
        Dim ActObj As New classes.MyXapAction

        Try

            bResult = DeSerializeActionObject(Data, ActObj)

        Catch ex As Exception
            bResult = False

        End Try
        If bResult Then
            '
            ' we succeeded so the information returned is valid to send as a result.
            '
            Return New strAction With {.ActObj = ActObj, .Result = True}
        Else
            '
            ' we did not succeed so the information returned is not valid
            '
            Return New strAction With {.ActObj = Nothing, .Result = False}
        End If

    End Function


    Private Sub Add_Update_Action(ByVal Act As Object)
        '
        ' Adds an action object to the global actions collection
        ' The action object must already be filled before calling this function.
        '
        If Act Is Nothing Then Exit Sub

        Dim ActKey As String = ""

        Dim ActObj As classes.MyXapAction = Nothing
        Try
            ActObj = Act

        Catch ex As Exception
            ActObj = Nothing

        End Try
        '
        ' get the key to search for and tet create it if not already created.
        '
        If ActObj Is Nothing = False Then

            '
            ' make a string from the ActionUID to use as a key value
            '
            If ActObj.ActionUID < 1 Then
                '
                ' this action object has never had an actionUID assigned to it
                ' this must be a trigger object not properly passed in. Exit
                '
                Exit Sub
            End If
            ActKey = "K" & ActObj.ActionUID.ToString
            '
            ' are we able to find the action object already?
            '
            If colActs.ContainsKey(ActKey) = True Then
                '
                ' already have a action object in the collection with this key
                ' remove it.
                '
                SyncLock colActs.SyncRoot
                    colActs.Remove(ActKey)
                End SyncLock
            End If
            '
            ' add this action object
            '
            colActs.Add(ActKey, ActObj)
        End If

    End Sub

    Private Function GetActions(ByVal ActionInfo As IPlugInAPI.strTrigActInfo, ByRef DataIn() As Byte) As strAction
        '
        ' Locate or create a action information for the given trigger key values 
        ' ActionInfo contains the trigger key value indivually broken out and 
        ' Data contains the trigger key values as one long array.
        '
        Dim ActResult As strAction
        Dim Exists As Boolean = False


        '
        ' look for an existing action object. 
        ' this will be true unless the application had just restarted and a configured action already exists from a previous run.
        '
        If ValidActionInfo(ActionInfo) Then

            ActResult = ActionFromInfo(ActionInfo)

            If ActResult.Result Then

                Dim ActObj As classes.MyXapAction = ActResult.ActObj         ' the pointer to the existing SIGNAL object

                If ActObj Is Nothing = False Then

                    ActResult = New strAction With {.ActObj = ActObj, .Result = True}

                    Return ActResult

                End If

            End If
        End If

        If Not Exists Then
            '
            ' look in Data for an action object and return it if found
            '
            ' Actions use the actinfo structure which has the same value information as the action key valules
            '
            If DataIn IsNot Nothing AndAlso DataIn.Length > 20 Then
                ActResult = ActionFromData(DataIn)
                If ActResult.Result Then
                    Dim ActObj As classes.MyXapAction = ActResult.ActObj
                    If ActObj Is Nothing = False Then
                        If Not ActObj.ActionUID = 0 Then
                            ActResult = New strAction With {.ActObj = ActObj, .Result = True}
                            Return ActResult
                        End If
                    End If
                End If
            End If

        End If

        If Not Exists Then
            '
            ' the action object could not be found in the collection so check
            ' if the action info passed has valid values and use it to create a new action object
            ' this is used to avoid omitting the key values to new if they cannot be extracted from the data passed in
            '
            If ValidActionInfo(ActionInfo) Then

                Dim strkey As String = ""
                strkey = "K" & ActionInfo.UID.ToString
                Dim ActObj As New classes.MyXapAction
                '
                ' if the action object was not found in the collection and could not be extracted from the Data input
                ' then create a new one and use the information from the ActionInfo Structure
                '
                ActObj.ActionUID = ActionInfo.UID
                ActObj.ActionInfo = ActionInfo

                Try
                    Add_Update_Action(ActObj)

                Catch ex As Exception
                    '
                    ' adding the object to the collection did not work so just return the object as an object
                    '
                    ActResult = New strAction With {.ActObj = ActObj, .Result = False}
                    Return ActResult

                End Try

                ActResult = New strAction With {.ActObj = ActObj, .Result = True}
                Return ActResult

            End If

        End If

        Return New strAction With {.ActObj = Nothing, .Result = False}

    End Function

    Public Function HandleAction(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As Boolean

        Try
            ' make sure the action looks valid
            Dim ActResult As strAction = GetActions(ActInfo, ActInfo.DataIn)

            If ActResult.Result Then
                '
                ' send commands as defined in the action
                '
                Dim ActObj = ActResult.ActObj
                Dim Msg As String
                '
                ' use the CommandUse file browser to select a command. The CommandURL contains the file name selected.
                '
                Msg = My.Computer.FileSystem.ReadAllText(ActObj.xAPMessage)

                gXap.SendToSocket(Replace(Msg, vbCr, ""))

                Return True

            Else
                Return False
            End If

        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "HandleAction", ex.Message)
        End Try

    End Function


    Public Function ActionConfigured(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As Boolean
        '
        ' Is the action properly configured?
        '
        ' look at the data and determine if the return value should be true or false.
        ' true meaning the information is complete and OK

        Dim ActResult As strAction = GetActions(ActInfo, ActInfo.DataIn)
        Dim ActObj As classes.MyXapAction
        If ActResult.ActObj Is Nothing Then
            Return False
        End If

        ' assume it was ok for commiting changes 
        ActObj = ActResult.ActObj       ' the action information object

        Return Not ActObj.xAPMessage = ""

    End Function


    Public Function ActionBuildUI(ByVal sUnique As String, ByVal ActInfo As IPlugInAPI.strTrigActInfo) As String

        '
        ' data is stored in DataIn . The size of DataIn is determined by the plugin
        ' the maximum size of DataIn is 1024 bytes
        '
        Dim ActResult As strAction = GetActions(ActInfo, ActInfo.DataIn)
        Dim ActionUID As Integer
        '
        ' check for valid return
        '
        If ActResult.Result Then
            '
            ' every trigger is unique based on the UID which is the unique value saved in Data().
            ' no trigger can have the same UID. Trigger UIDs are only assigned once and never change
            ' as long as the unique control names like a TextBox or CheckBox have a unique string in them
            ' the most efficent method is to add the UID to the control name making a unique 
            ' no other trigger can have the same UID, no other trigger can have the same trigger type 
            '
            Dim ActObj As classes.MyXapAction = ActResult.ActObj
            If ActObj Is Nothing = False Then
                ActionUID = ActObj.ActionUID
                '
                ' return the information to display for this device trigger
                '
                ' the name of the control on the web page must be unique on the page for all triggers 
                ' for all instances
                '
                Dim ActionUniqueKey As String = ActionUID.ToString
                '
                ' Browser control set up.
                '
                Dim ctrlCurrentxAPFile As New Scheduler.clsJQuery.jqLocalFileSelector("xapAction_" & ActionUniqueKey & sUnique, Pagename, True)
                ctrlCurrentxAPFile.path = hs.GetAppPath() & slash & "Data"
                ctrlCurrentxAPFile.AddExtension("*.xAP")
                ctrlCurrentxAPFile.label = "Upload from xAP Message Viewer file..."

                Dim stb As StringBuilder = New StringBuilder
                stb.Append(ctrlCurrentxAPFile.Build)
                Return stb.ToString

            End If
        End If
        Return "Unknown xAP Action"

    End Function

    Public Function ActionProcessPostUI(ByVal PostData As Collections.Specialized.NameValueCollection, ByVal ActInfo As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn
        '
        ' PostData contains two values that are sent from ExecScript
        '
        ' PostData[0] = ID of parameter list
        ' PostData[1] = Value that the person selected in the drop down
        '
        ' return is of type IPlugInAPI.strMultiReturn
        ' 
        ActionProcessPostUI = Nothing

        Dim UID As String = ActInfo.UID.ToString
        ' set this ID into the action - the same ID will be passed to formatting and build UI functions
        Dim MR As IPlugInAPI.strMultiReturn = Nothing
        ' sResult will be what the user sees in the action on a fail to process
        MR.sResult = ""

        '
        ' We have passed the same eventTrigInfo variable in the data for both the out and in so it already has the most updated data
        '
        MR.DataOut = ActInfo.DataIn
        MR.TrigActInfo = ActInfo
        '
        ' if PostData is empty we have nothing to do.
        '
        If PostData Is Nothing Then
            Return MR
        End If

        If PostData.Count < 1 Then

            Return MR
        End If

        Dim PostDat As Collections.Specialized.NameValueCollection = PostData

        ' looks like it should be ok so let's get the action info we are working with
        ' we set up the action with everything empty so we can re-use this routine over and over 
        '   either for changing the settings or to start populating the options
        Try
            '
            '
            Dim xapaddress As Boolean = False
            Dim xapTimeout As Boolean = False
            Dim xapCommand As String = ""
            Dim xapTimeoutValue As String = ""
            Dim xapAddressValue As String = ""

            For Each Key As String In PostDat.Keys          ' search for the CCD post values
                '
                ' we have to step through the whole list of post selections
                '
                If Key Is Nothing Then
                ElseIf String.IsNullOrEmpty(Key.Trim) Then
                Else

                    '
                    ' CCD value found. Get it for comparison to another CCD which is less 
                    '
                    If InStr(Key, "xapAction_" & UID, CompareMethod.Binary) > 0 Then

                        xapaddress = True
                        xapAddressValue = PostDat.Item(Key)
                        Exit For

                    End If


                End If

            Next

            If xapaddress Then

                Dim ActResult As strAction = GetActions(MR.TrigActInfo, ActInfo.DataIn)
                Dim ActObj As classes.MyXapAction = ActResult.ActObj

                With ActObj
                    .ActionUID = ActInfo.UID
                    .ActionInfo = ActInfo
                    .xAPMessage = xapAddressValue
                End With

                Try
                    Add_Update_Action(ActObj)

                    If SerializeActionObject(ActObj, MR.DataOut) = False Then ' fails to build the DataOut array
                        MR.sResult = "draviNor Error, Serialization failed. Signal Action not added."

                    End If
                Catch ex As Exception
                    xapGlobal.hsWritelog("draviNor", "ActionPostUI " & ex.Message)

                End Try

            End If
            Return MR

        Catch ex As Exception
            ' some thing went wrong process the error
            MR.sResult = "ERROR, Exception in ActionPost UI " & ex.Message
            Return MR
        End Try

    End Function


    Public Function ActionFormatUI(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As String
        '
        ' This is what the user will see in the summary of the actions you set up.
        ' If there is no action information, just return ""
        '
        ' sometime in this function call hs.GetActionText(ActInfo) to set the text in the action string
        ' or it will just show 'Plug-in Specified' in the action
        '
        ' BE sure you set this for important events or else there is no way to determine what
        ' action was executed.
        '
        Dim ActResult As strAction = GetActions(ActInfo, ActInfo.DataIn)

        ' you can use hs.ActionText to set what the user sees - this is built into HomeSeer and can be used
        ' to make a generic action formater
        If ActResult.ActObj Is Nothing = False Then
            Dim ActObj As classes.MyXapAction = ActResult.ActObj
            Dim CmdString As String = ActObj.xAPMessage
            Dim stb As New System.Text.StringBuilder
            stb.Append("Send xAP from ")
            stb.Append(CmdString)
            Dim stro As String = stb.ToString
            stb = Nothing
            Return stro
        Else
            Return ""
        End If

    End Function

#End Region

#Region "Trigger Functions"

    Friend Enum eTriggerType As Integer
        '
        ' enumerate values for each type of trigger. This is used instead of trigger numbers
        ' to avoid errors due to changing the structure or position of the trigger
        ' Specific trigger numbers used in the collection will not work if changed later. 
        ' A trigger number assigned to one type implies that trigger type FOREVER. The position
        ' and sub trigger number cannot be changed by the plugin designer.
        '
        OneReceive = 1       ' xAP message received.
        TwoTimeout = 2       ' xAP message not received within the timeout.

        Unknown = 0          ' this means there was an error getting the Trigger type.
        '
    End Enum

    Friend Function ValidTrigInfo(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean
        '
        ' check if the evRef and TANumber have values we expect to see
        '
        If TrigInfo.evRef <= 0 Then Return False
        If (TrigInfo.TANumber > 0) And (TrigInfo.TANumber < 3) Then Return True
        Return False

    End Function

    Friend Function TriggerFromInfo(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As strTrigger

        Dim strKey As String = ""
        Dim TrigObject As Object = Nothing

        '
        ' just make sure the given trigger info has a valid trigger number and a valid subtrig no matter the trigger type
        '
        strKey = "K" & TrigInfo.UID.ToString

        If colTrigs Is Nothing = False Then
            '
            ' check for a trigger that has already been created.
            '
            If colTrigs.ContainsKey(strKey) = True Then
                '
                ' there is already an trigger object created for the TrigInfo passed in
                '
                TrigObject = Nothing
                TrigObject = colTrigs.Item(strKey)
                If TrigObject Is Nothing = False Then
                    Dim TrigResult As strTrigger
                    With TrigResult
                        .Result = False
                        .UID = TrigInfo.UID
                        '
                        ' TrigObject pointers can be tested and cast to determine their object type
                        '
                        '
                        If TypeOf TrigObject Is classes.MyTrigger1xAPReceive Then
                            .WhichTrigger = eTriggerType.OneReceive
                            .TrigObj = TrigObject
                            .UID = CType(TrigObject, classes.MyTrigger1xAPReceive).TriggerUID
                            .Result = True
                            Return TrigResult
                        End If
                        '
                        If TypeOf TrigObject Is classes.MyTrigger2xAPTimeout Then
                            .WhichTrigger = eTriggerType.TwoTimeout
                            .TrigObj = TrigObject
                            .UID = CType(TrigObject, classes.MyTrigger2xAPTimeout).TriggerUID
                            .Result = True
                            Return TrigResult
                        End If

                    End With
                End If

            End If
        End If
        '
        ' no trigger object was found in the collection for the trigger info passed in
        '
        With TriggerFromInfo
            .WhichTrigger = eTriggerType.Unknown
            .Result = False
            .TrigObj = Nothing
        End With
        Return TriggerFromInfo
    End Function

    Private Function DeSerializeTimeoutTrigger(ByRef bteIn() As Byte, ByRef ObjOut As classes.MyTrigger2xAPTimeout) As Boolean
        '
        ' give a reference to a signal object and a pointer to a buffer setting the return value to True
        ' and the buffer is filled with the signal object
        '
        If bteIn Is Nothing Then Return False
        If bteIn.Length < 1 Then Return False
        If ObjOut Is Nothing Then Return False

        Dim objIn As classes.MyTrigger2xAPTimeout
        Dim bf1 As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        '
        ' deserialize the stream of bytes back into an object.
        '
        Try

            ObjOut = Nothing

            Dim inStream As New System.IO.MemoryStream(bteIn)

            objIn = bf1.Deserialize(inStream)

            If objIn Is Nothing Then
                Return False
            End If

            ObjOut = objIn

            If ObjOut Is Nothing Then
                Return False
            End If

            Return True

        Catch exCast As InvalidCastException
            Return False

        Catch ex As Exception
            hs.WriteLog("draviNor", "DeSerializeTimeoutTrigger " & ex.Message)
            Return False
        End Try

    End Function

    Private Function DeSerializeReceiveTrigger(ByRef bteIn() As Byte, ByRef ObjOut As classes.MyTrigger1xAPReceive) As Boolean
        '
        ' give a reference to a signal object and a pointer to a buffer setting the return value to True
        ' and the buffer is filled with the signal object
        '
        If bteIn Is Nothing Then Return False
        If bteIn.Length < 1 Then Return False
        If ObjOut Is Nothing Then Return False

        Dim objIn As classes.MyTrigger1xAPReceive
        Dim bf1 As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        '
        ' deserialize the stream of bytes back into an object.
        '
        Try

            ObjOut = Nothing

            Dim inStream As New System.IO.MemoryStream(bteIn)

            objIn = bf1.Deserialize(inStream)

            If objIn Is Nothing Then
                Return False
            End If

            ObjOut = objIn

            If ObjOut Is Nothing Then
                Return False
            End If

            Return True

        Catch exCast As InvalidCastException
            Return False

        Catch ex As Exception
            hs.WriteLog("draviNor", "DeSerializeReceiveTrigger " & ex.Message)
            Return False
        End Try

    End Function

    Private Function SerializeReceiveTrigger(ByRef ObjIn As classes.MyTrigger1xAPReceive, ByRef bteOut() As Byte) As Boolean
        '
        ' Sets the buffer given to the serialized stream from the object passed
        '
        If ObjIn Is Nothing Then Return False
        Dim ms As New System.IO.MemoryStream
        Dim bf2 As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

        Try
            '
            ' serialize the object into a stream then return the stream information in the bteBuf array of bytes.
            '
            bf2.Serialize(ms, ObjIn)

            ReDim bteOut(ms.Length - 1)

            bteOut = ms.ToArray

            Return True

        Catch ex As Exception
            xapGlobal.hsWritelog("draviNor", "SerializeReceiveTrigger " & ObjIn.ToString & " :" & ex.Message)

            Return False

        End Try
    End Function

    Private Function SerializeTimeoutTrigger(ByRef ObjIn As classes.MyTrigger2xAPTimeout, ByRef bteOut() As Byte) As Boolean
        '
        ' Sets the buffer given to the serialized stream from the object passed
        '
        If ObjIn Is Nothing Then Return False
        Dim ms As New System.IO.MemoryStream
        Dim bf2 As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

        Try
            '
            ' serialize the object into a stream then return the stream information in the bteBuf array of bytes.
            '
            bf2.Serialize(ms, ObjIn)

            ReDim bteOut(ms.Length - 1)

            bteOut = ms.ToArray

            Return True

        Catch ex As Exception
            xapGlobal.hsWritelog("draviNor", "SerializeTimeoutTrigger " & ObjIn.ToString & " :" & ex.Message)

            Return False

        End Try
    End Function

    Friend Function TriggerFromData(ByRef Data() As Byte) As strTrigger
        '
        ' give a reference to a signal object and a pointer to a buffer setting the return value to True
        ' and the buffer is filled with the signal object
        '
        TriggerFromData = New strTrigger With {.WhichTrigger = eTriggerType.Unknown, .Result = False}
        If Data Is Nothing Then Return TriggerFromData
        If Data.Length < 1 Then Return TriggerFromData

        Dim bResult As Boolean = False

        Dim SignalObj As Object
        Dim TimeoutTriggerObj As New classes.MyTrigger2xAPTimeout

        SignalObj = TimeoutTriggerObj
        '
        ' Try to de-seraialize the data into a TIMEOUT Trigger Object
        '
        Try

            bResult = DeSerializeTimeoutTrigger(Data, TimeoutTriggerObj)

        Catch ex As Exception
            bResult = False

        End Try
        '
        ' was the deserialize successful or not?
        '
        If bResult = False Then
            '
            ' Try to set the data into a RECEIEVE Trigger Object
            '
            Dim ReceiveTriggerObj As New classes.MyTrigger1xAPReceive
            '
            ' we were not successful at deserializing the TIMEOUT trigger object so try the RECEIEVE trigger object
            '
            Try

                bResult = DeSerializeReceiveTrigger(Data, ReceiveTriggerObj)

            Catch ex As Exception
                bResult = False

            End Try

            If bResult Then
                '
                ' we succeeded so the information returned is valid to send as a result.
                '
                With TriggerFromData
                    .WhichTrigger = eTriggerType.OneReceive
                    .TrigObj = ReceiveTriggerObj
                    .UID = ReceiveTriggerObj.TriggerUID
                    .Result = True
                End With
                Return TriggerFromData
            End If
        Else
            '
            '
            ' we were successful at deserializing as a TIMEOUT TRiggerObject
            '
            With TriggerFromData
                .WhichTrigger = eTriggerType.TwoTimeout
                .TrigObj = TimeoutTriggerObj
                .UID = TimeoutTriggerObj.TriggerUID           ' the Trigger UID is saved in the trigger object
                .Result = True
            End With
            Return TriggerFromData
        End If
        '
        ' Neither type of trigger could be deserialized.
        '
        With TriggerFromData
            .WhichTrigger = eTriggerType.Unknown
            .TrigObj = Nothing
            .UID = 0
            .Result = False
        End With
        Return TriggerFromData
    End Function

    Public Sub Add_Update_Trigger(ByVal Trig As Object)
        '
        ' Adds a trigger object to the global triggers collection
        ' The trigger object must already be filled before calling this function.
        '
        Try

            If Trig Is Nothing Then Exit Sub
            Dim TrigKey As String = ""

            If TypeOf (Trig) Is classes.MyTrigger1xAPReceive Then
                '
                ' work on a copy of the class Object
                '
                Dim TrigObj As classes.MyTrigger1xAPReceive = Nothing
                Try
                    TrigObj = CType(Trig, classes.MyTrigger1xAPReceive)

                Catch ex As Exception
                    TrigObj = Nothing

                End Try
                '
                ' add a TRIGGER object to the collection
                '
                If TrigObj Is Nothing = False Then

                    If TrigObj.TriggerUID < 1 Then
                        '
                        ' this trigger object has never had a triggerUID assigned to it
                        ' this must be an action object not properly passed in. Exit
                        '
                        Exit Sub
                    End If

                    TrigKey = "K" & TrigObj.TriggerUID.ToString
                    '
                    ' are we able to find the Trigger object already?
                    '
                    If colTrigs.ContainsKey(TrigKey) = True Then
                        '
                        ' already have a Trigger object in the collection with this key
                        ' remove it.
                        '
                        SyncLock colTrigs.SyncRoot
                            colTrigs.Remove(TrigKey)
                        End SyncLock
                    End If
                    '
                    ' add this Trigger object
                    '
                    colTrigs.Add(TrigKey, TrigObj)

                End If

            ElseIf TypeOf (Trig) Is classes.MyTrigger2xAPTimeout Then

                '
                ' work on a copy of the class Object
                '
                Dim TrigObj As classes.MyTrigger2xAPTimeout = Nothing
                Try
                    TrigObj = CType(Trig, classes.MyTrigger2xAPTimeout)

                Catch ex As Exception
                    TrigObj = Nothing

                End Try
                '
                ' add a TRIGGER object to the collection
                '
                If TrigObj Is Nothing = False Then

                    If TrigObj.TriggerUID < 1 Then
                        '
                        ' this trigger object has never had a triggerUID assigned to it
                        ' this must be an action object not properly passed in. Exit
                        '
                        Exit Sub
                    End If

                    TrigKey = "K" & TrigObj.TriggerUID.ToString
                    '
                    ' are we able to find the Trigger object already?
                    '
                    If colTrigs.ContainsKey(TrigKey) = True Then
                        '
                        ' already have a Trigger object in the collection with this key
                        ' remove it.
                        '
                        SyncLock colTrigs.SyncRoot
                            colTrigs.Remove(TrigKey)
                        End SyncLock
                    End If
                    '
                    ' add this Trigger object
                    '
                    colTrigs.Add(TrigKey, TrigObj)

                End If
            End If


        Catch ex As Exception
            xapGlobal.hsWritelog("draviNor", "Add_Update_Trigger " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Locate or create a trigger information for the given trigger key values 
    ''' TrigInfo contains the trigger key value indivually broken out and 
    ''' Data contains the trigger key values as one long array.
    ''' </summary>
    ''' <param name="TrigInfo">(IPlugInAPI.strTrigActInfo) passed to the plugin during the RegisterEvent procedure</param>
    ''' <param name="DataIn">the Data(11) information passed in from EventTrigInfo during RegisterEvent on the plug-in</param>
    ''' <returns>a strTrigger structure with the WhichTrigger, TrigObj and Result values filled and an object pointer to TrigObj</returns>
    ''' <remarks></remarks>
    Private Function GetTrigs(ByVal TrigInfo As IPlugInAPI.strTrigActInfo, ByRef DataIn() As Byte) As strTrigger
        '
        Dim TrigResult As strTrigger
        Dim Exists As Boolean = False
        Dim OneReceiveTrigger As classes.MyTrigger1xAPReceive = Nothing
        Dim TwoTimeoutTrigger As classes.MyTrigger2xAPTimeout = Nothing
        Dim WhichType As eTriggerType = eTriggerType.Unknown
        '
        ' look for an existing trigger object. 
        ' this will be true unless the application had just restarted and a configured trigger already exists from a previous run.
        '
        If ValidTrigInfo(TrigInfo) Then

            TrigResult = TriggerFromInfo(TrigInfo)

            If TrigResult.WhichTrigger <> eTriggerType.Unknown AndAlso TrigResult.Result = True Then

                '
                'the passed value of Trig was found in the collection of triggers so an object was successfully created.
                ' return with this found trigger object
                '
                If TrigResult.WhichTrigger = eTriggerType.OneReceive Then
                    OneReceiveTrigger = TrigResult.TrigObj
                    If OneReceiveTrigger Is Nothing = False Then
                        With GetTrigs
                            .TrigObj = OneReceiveTrigger
                            .UID = TrigInfo.UID
                            .WhichTrigger = eTriggerType.OneReceive
                            .Result = True
                            Return GetTrigs          ' return with this found trigger object
                        End With

                    End If
                    '
                ElseIf TrigResult.WhichTrigger = eTriggerType.TwoTimeout Then
                    TwoTimeoutTrigger = TrigResult.TrigObj
                    If TwoTimeoutTrigger Is Nothing = False Then
                        With GetTrigs
                            .TrigObj = TwoTimeoutTrigger
                            .UID = TrigInfo.UID
                            .WhichTrigger = eTriggerType.TwoTimeout
                            .Result = True
                            Return GetTrigs          ' return with this found trigger object
                        End With

                    End If
                End If
                '
            End If

        End If
        '
        If Not Exists Or WhichType = eTriggerType.Unknown Then
            '
            ' look in Data for a trigger object and return a trigger object from the collection if found
            ' triggers use the bytTrig and the data bytes
            '
            Dim strTest As strTrigger

            If DataIn IsNot Nothing AndAlso DataIn.Length > 20 Then

                strTest = TriggerFromData(DataIn)

                If strTest.WhichTrigger <> eTriggerType.Unknown AndAlso strTest.Result = True Then
                    '
                    ' test for existing trigger object
                    '
                    If strTest.WhichTrigger = eTriggerType.OneReceive Then
                        OneReceiveTrigger = strTest.TrigObj
                        If OneReceiveTrigger Is Nothing = False Then
                            If Not OneReceiveTrigger.TriggerUID = 0 Then
                                '
                                ' return with this found trigger object
                                '
                                With GetTrigs
                                    .TrigObj = OneReceiveTrigger
                                    .UID = TrigInfo.UID
                                    .WhichTrigger = eTriggerType.OneReceive
                                    .Result = True
                                    Return GetTrigs
                                End With
                            End If

                        End If
                    ElseIf strTest.WhichTrigger = eTriggerType.TwoTimeout Then
                        TwoTimeoutTrigger = strTest.TrigObj
                        If TwoTimeoutTrigger Is Nothing = False Then
                            If Not TwoTimeoutTrigger.TriggerUID = 0 Then
                                '
                                ' return with this found trigger object
                                '
                                With GetTrigs
                                    .TrigObj = TwoTimeoutTrigger
                                    .UID = TrigInfo.UID
                                    .WhichTrigger = eTriggerType.TwoTimeout
                                    .Result = True
                                    Return GetTrigs
                                End With
                            End If

                        End If
                    End If
                End If
                '
            End If
        End If
        '
        If Not Exists Or WhichType = eTriggerType.Unknown Then
            '
            ' the trigger object could not be found in the collection so check
            ' if the trigger info passed has valid values and use it to create a new trigger object
            ' this is used to avoid omitting the key values to new if they cannot be extracted from the data passed in
            '
            If ValidTrigInfo(TrigInfo) Then

                Dim strkey As String = ""
                '
                ' if the trigger object was not found in the collection and could not be extracted from the Data input
                ' then create a new one and use the information from the TrigInfo Structure
                '
                strkey = "K" & TrigInfo.UID.ToString

                Select Case TrigInfo.TANumber
                    Case 1
                        OneReceiveTrigger = New classes.MyTrigger1xAPReceive
                        OneReceiveTrigger.TriggerUID = TrigInfo.UID
                        OneReceiveTrigger.EvRef = TrigInfo.evRef 'Device TRef'
                        '
                        Try
                            Add_Update_Trigger(OneReceiveTrigger)
                        Catch ex As Exception
                            '
                        End Try
                        With GetTrigs
                            .TrigObj = OneReceiveTrigger
                            .WhichTrigger = eTriggerType.OneReceive
                            .UID = TrigInfo.UID
                            .Result = True
                        End With
                        Return GetTrigs
                        '
                    Case 2
                        TwoTimeoutTrigger = New classes.MyTrigger2xAPTimeout
                        With TwoTimeoutTrigger
                            .TriggerUID = TrigInfo.UID
                            .TrigInfo = TrigInfo
                            .LastReceievedDate = Now 'Initialize to now.
                        End With
                        '
                        Try
                            Add_Update_Trigger(TwoTimeoutTrigger)
                        Catch ex As Exception
                            '
                        End Try
                        With GetTrigs
                            .TrigObj = TwoTimeoutTrigger
                            .WhichTrigger = eTriggerType.TwoTimeout
                            .UID = TrigInfo.UID
                            .Result = True
                        End With
                        Return GetTrigs
                        '
                    Case Else

                        With GetTrigs
                            .TrigObj = Nothing
                            .WhichTrigger = eTriggerType.Unknown
                            .UID = TrigInfo.UID
                            .Result = False
                        End With

                        Return GetTrigs
                End Select
            End If
            '
            If ValidTrig(TrigInfo.TANumber) Then
                '
                Select Case TrigInfo.TANumber
                    Case 1
                        OneReceiveTrigger = New classes.MyTrigger1xAPReceive
                        OneReceiveTrigger.TriggerUID = TrigInfo.UID
                        '
                        Try
                            Add_Update_Trigger(OneReceiveTrigger)
                        Catch ex As Exception
                            '
                        End Try
                        With GetTrigs
                            .TrigObj = OneReceiveTrigger
                            .WhichTrigger = eTriggerType.OneReceive
                            .UID = TrigInfo.UID
                            .Result = True
                        End With
                        Return GetTrigs
                        '
                        '
                    Case 2
                        TwoTimeoutTrigger = New classes.MyTrigger2xAPTimeout
                        TwoTimeoutTrigger.TriggerUID = TrigInfo.UID
                        '
                        Try
                            Add_Update_Trigger(TwoTimeoutTrigger)
                        Catch ex As Exception
                            '
                        End Try
                        If TrigInfo.SubTANumber = 2 Then TwoTimeoutTrigger.SubTrigger2 = True
                        '
                        With GetTrigs
                            .TrigObj = TwoTimeoutTrigger
                            .UID = TrigInfo.UID
                            .WhichTrigger = eTriggerType.TwoTimeout
                            .Result = True
                        End With
                        Return GetTrigs
                        '

                    Case Else
                        '
                        ' should not be here
                        '
                        With GetTrigs
                            .TrigObj = Nothing
                            .WhichTrigger = eTriggerType.Unknown
                            .UID = TrigInfo.UID
                            .Result = False
                        End With
                        Return GetTrigs
                        '
                End Select


            End If
            '
        End If
        '
        ' we should have found the desired trigger by now so 
        ' this asks if the user is deleting the trigger
        '
        With GetTrigs
            .TrigObj = Nothing
            .WhichTrigger = eTriggerType.Unknown
            .UID = TrigInfo.UID
            .Result = False
        End With
        Return GetTrigs

    End Function

    '
    ' Is the trigger properly configured?
    '
    ' look at the data and determine if the return value should be true or false.
    ' true meaning the information is complete and OK
    '
    Public ReadOnly Property TriggerConfigured(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean

        Get
            '
            ' determine if the given trigger object as configured in Data is correctly configured
            '
            Dim TrigResult As strTrigger = GetTrigs(TrigInfo, TrigInfo.DataIn)
            If TrigResult.TrigObj Is Nothing Then Return False

            ' assume it was ok for commiting changes 
            If TrigResult.WhichTrigger = eTriggerType.OneReceive Then
                Dim OneReceiveTrigger = CType(TrigResult.TrigObj, classes.MyTrigger1xAPReceive)   ' the trigger information object
                Return Not OneReceiveTrigger.SourceAddress = ""
            ElseIf TrigResult.WhichTrigger = eTriggerType.TwoTimeout Then
                Dim TwoTimeoutTrigger = CType(TrigResult.TrigObj, classes.MyTrigger2xAPTimeout)   ' the trigger information object
                Return Not TwoTimeoutTrigger.SourceAddress = "" And TwoTimeoutTrigger.Timeout > 0
            Else
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Every trigger is unique based on the UID which is the unique value saved in Data().
    ''' 
    ''' no trigger can have the same UID, no other trigger can have the same trigger type 
    ''' as long as the unique control names like a TextBox or CheckBox have a unique string in them
    ''' the most efficent method is to add the UID to the control name making a unique 
    ''' </summary>
    ''' <param name="sUnique">trigger UID</param>
    ''' <param name="TrigInfo">contains all information about the trigger</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TriggerBuildUI(ByVal sUnique As String, ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As String
        Try

            If TrigInfo.TANumber = 1 Then
                '
                Dim TrigResult As strTrigger = GetTrigs(TrigInfo, TrigInfo.DataIn)
                If TrigResult.Result AndAlso TrigResult.WhichTrigger = eTriggerType.OneReceive AndAlso TrigResult.TrigObj Is Nothing = False Then
                    '
                    ' return the information to display for this device trigger
                    '
                    ' the name of the control on the web page must be unique on the page for all triggers 
                    ' for all instances
                    '
                    Dim OneReceiveTrigger As classes.MyTrigger1xAPReceive = Nothing
                    OneReceiveTrigger = TrigResult.TrigObj
                    If OneReceiveTrigger Is Nothing = False Then
                        If OneReceiveTrigger.Condition = True Then
                            Return ""
                        End If
                        Dim strUni As String = TrigInfo.UID.ToString '
                        Dim ctrlCurrentxAPAddress As New Scheduler.clsJQuery.jqTextBox("xapSource_" & strUni & sUnique _
                                                                                        , "", OneReceiveTrigger.SourceAddress, Pagename, 80, True)
                        Dim stb As New System.Text.StringBuilder
                        stb.Append("Source xAP Address")
                        stb.Append(ctrlCurrentxAPAddress.Build)
                        Return stb.ToString
                    Else
                        Return ""
                    End If

                Else
                    '
                    ' TrigResults return failed.
                    '
                    Return ""
                End If
                '
            ElseIf TrigInfo.TANumber = 2 Then

                Dim TrigResult As strTrigger = GetTrigs(TrigInfo, TrigInfo.DataIn)
                If TrigResult.Result AndAlso TrigResult.WhichTrigger = eTriggerType.TwoTimeout AndAlso TrigResult.TrigObj Is Nothing = False Then
                    '
                    ' return the information to display for this device trigger
                    '
                    ' the name of the control on the web page must be unique on the page for all triggers 
                    ' for all instances
                    '
                    Dim TwoTimeoutTrigger As classes.MyTrigger2xAPTimeout = Nothing
                    TwoTimeoutTrigger = TrigResult.TrigObj
                    If TwoTimeoutTrigger Is Nothing = False Then
                        If TwoTimeoutTrigger.Condition = True Then
                            Return ""
                        End If
                        Dim strUni As String = TrigInfo.UID.ToString '
                        Dim stb As New System.Text.StringBuilder
                        Dim ctrlCurrentxAPAddress As New Scheduler.clsJQuery.jqTextBox("xapSource_" & strUni & sUnique _
                                                                                        , "", TwoTimeoutTrigger.SourceAddress, Pagename, 80, True)
                        Dim strTimeout As String = ""
                        If Not TwoTimeoutTrigger.Timeout = 0 Then
                            Dim intTimeout As Integer = TwoTimeoutTrigger.Timeout
                            strTimeout = intTimeout.ToString
                        End If
                        Dim ctrlCurrentxAPTimeout As New Scheduler.clsJQuery.jqTextBox("xapTimeout_" & strUni & sUnique _
                                                                                        , "", strTimeout, Pagename, 4, True)

                        stb.Append("Source xAP Address")
                        stb.Append(ctrlCurrentxAPAddress.Build)
                        stb.Append("Timeout")
                        stb.Append(ctrlCurrentxAPTimeout.Build)
                        stb.Append(" Minutes")
                        Return stb.ToString
                    Else
                        Return ""
                    End If
                Else
                    '
                    ' TrigResults return failed.
                    '
                    Return ""
                End If
            End If
            Return ""
        Catch ex As Exception
            xapGlobal.hsWritelogEx("draviNor", "TriggerUI", ex.Message)
            Return ""
        End Try
    End Function

    Public Function TriggerProcessPostUI(ByVal PostData As Collections.Specialized.NameValueCollection, ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn

        ' 
        ' PostData contains two values that are sent from ExecScript
        ' 
        ' PostData[0] = ID of parameter list
        ' PostData[1] = Value that the person selected in the drop down
        ' 
        ' return is of type IPlugInAPI.strMultiReturn
        ' 

        TriggerProcessPostUI = Nothing

        Dim UID As String = TrigInfo.UID.ToString
        ' set this ID into the action - the same ID will be passed to FormatUI and build UI functions
        Dim MR As IPlugInAPI.strMultiReturn = Nothing
        ' sResult will be what the user sees in the action on a fail to process
        MR.sResult = ""

        '
        ' We have passed the same eventTrigInfo variable in the data for both the out and in so it already has the most updated data
        '
        MR.DataOut = TrigInfo.DataIn
        MR.TrigActInfo = TrigInfo
        '
        ' is the given trigger information valid?
        '
        Dim TrigResult As strTrigger = GetTrigs(MR.TrigActInfo, TrigInfo.DataIn)
        If TrigResult.Result = False Then
            '
            ' return information that the trigger info is invalid.
            '
            MR.DataOut = Nothing
            MR.sResult = "No trigger object was created by draviNor - not enough information provided."
            Return MR

        End If
        '
        ' if PostData is empty we have nothing to do.
        '
        If PostData Is Nothing Then
            Return MR
        End If

        If PostData.Count < 1 Then
            Return (MR)
        End If

        Dim PostDat As Collections.Specialized.NameValueCollection = PostData

        ' looks like it should be ok so let's get the trigger info we are working with
        ' we set up the trigger with everything empty so we can re-use this routine over and over 
        '   either for changing the settings or to start populating the options
        Try
            '
            '
            Dim xapaddress As Boolean = False
            Dim xapTimeout As Boolean = False
            Dim xapAddressValue As String = ""
            Dim xapTimeoutValue As String = ""

            For Each Key As String In PostDat.Keys          ' search for the CCD post values
                '
                ' we have to step through the whole list of post selections
                '
                If Key Is Nothing Then
                ElseIf String.IsNullOrEmpty(Key.Trim) Then
                Else
                    '
                    ' CCD value found. Get it for comparison to another CCD which is less 
                    '
                    If InStr(Key, "xapSource_" & UID, CompareMethod.Binary) > 0 Then

                        xapaddress = True
                        xapAddressValue = PostDat.Item(Key)

                    End If
                    '
                    If InStr(Key, "xapTimeout_" & UID, CompareMethod.Binary) > 0 Then

                        xapTimeout = True
                        xapTimeoutValue = PostDat.Item(Key)

                    End If


                End If

            Next

            If xapaddress Then

                If TrigResult.WhichTrigger = eTriggerType.OneReceive Then

                    Dim OneReceiveTrigger = CType(TrigResult.TrigObj, classes.MyTrigger1xAPReceive)
                    With OneReceiveTrigger

                        .TriggerUID = TrigInfo.UID
                        .EvRef = TrigInfo.evRef
                        .SourceAddress = xapAddressValue
                    End With


                    Try
                        Add_Update_Trigger(OneReceiveTrigger)
                        If SerializeReceiveTrigger(OneReceiveTrigger, MR.DataOut) = False Then ' fails to build the DataOut array
                            MR.sResult = "draviNor Error, Serialization failed. Signal Trigger not added."

                        End If
                    Catch ex As Exception
                        xapGlobal.hsWritelog("draviNor", "TriggerPostUI " & ex.Message)
                    End Try
                Else

                    Dim TwoTimeoutTrigger = CType(TrigResult.TrigObj, classes.MyTrigger2xAPTimeout)
                    With TwoTimeoutTrigger

                        .TriggerUID = TrigInfo.UID
                        .TrigInfo = TrigInfo
                        .LastReceievedDate = Now 'Initialize to now.
                        .SourceAddress = xapAddressValue
                        If IsNumeric(xapTimeoutValue) Then
                            .Timeout = CInt(xapTimeoutValue)
                        Else
                            .Timeout = 0
                        End If

                    End With


                    Try
                        Add_Update_Trigger(TwoTimeoutTrigger)
                        If SerializeTimeoutTrigger(TwoTimeoutTrigger, MR.DataOut) = False Then ' fails to build the DataOut array
                            MR.sResult = "draviNor Error, Serialization failed. Signal Trigger not added."

                        End If
                    Catch ex As Exception
                        xapGlobal.hsWritelog("draviNor", "TriggerPostUI " & ex.Message)
                    End Try
                End If

            End If
            Return (MR)

        Catch ex As Exception
            ' some thing went wrong process the error
            MR.sResult = "ERROR, Exception in Trigger UI of draviNor: " & ex.Message
            Return (MR)
        End Try

    End Function


    Public Function TriggerFormatUI(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As String

        '
        ' This is what the user will see in the event summary for what you have configured
        ' If there is no trigger information, just return "". 
        ' sometime in this function call hs.GetEventText(TrigInfo) to set the conditional text 
        ' like 'Device', 'comes on', etc.
        ' 
        ' BE sure you set this for important events or else there is no way to determine what
        ' trigger was triggered.
        '
        Dim TrigResult As strTrigger = GetTrigs(TrigInfo, TrigInfo.DataIn)
        '
        If TrigResult.WhichTrigger = eTriggerType.OneReceive Then
            Dim OneReceiveTrigger As classes.MyTrigger1xAPReceive = CType(TrigResult.TrigObj, classes.MyTrigger1xAPReceive)

            Return "xAP message receievd from " & OneReceiveTrigger.SourceAddress
        ElseIf TrigResult.WhichTrigger = eTriggerType.TwoTimeout Then
            Dim TwoTimeoutTrigger As classes.MyTrigger2xAPTimeout = CType(TrigResult.TrigObj, classes.MyTrigger2xAPTimeout)

            Return "xAP message not received from " & TwoTimeoutTrigger.SourceAddress & " in " _
                             & TwoTimeoutTrigger.Timeout.ToString & " minutes"
        Else
            Return ""
        End If

    End Function

#End Region

#End Region

    '***********************************************************************************************
    '                                   HEADER ROUTINES
    '***********************************************************************************************

    Public Function name() As String
        ' return the unique name of your plug-in here
        Return "draviNor"
    End Function

    Public Function AccessLevel() As Integer
        Return 1
    End Function

    Private Sub InitializeTriggers()
        Try
            Dim Triggers As IPlugInAPI.strTrigActInfo()
            Dim TI As IPlugInAPI.strTrigActInfo
            Dim Trig As strTrigger
            Triggers = callback.GetTriggers("draviNor")

            For Each TI In Triggers

                Trig = GetTrigs(TI, TI.DataIn)
                If Trig.Result Then
                    If Trig.TrigObj Is Nothing = False Then
                        If Trig.WhichTrigger = eTriggerType.OneReceive Then
                            Dim OneReceiveTrigger As classes.MyTrigger1xAPReceive = CType(Trig.TrigObj, classes.MyTrigger1xAPReceive)
                            Add_Update_Trigger(OneReceiveTrigger)
                        ElseIf Trig.WhichTrigger = eTriggerType.TwoTimeout Then
                            Dim TwoTimeoutTrigger As classes.MyTrigger2xAPTimeout = CType(Trig.TrigObj, classes.MyTrigger2xAPTimeout)
                            Add_Update_Trigger(TwoTimeoutTrigger)
                            Dim UID As Integer = Trig.UID
                            If Not UID = 0 Then
                                If Not xAPTimeoutTimerDictionary.ContainsKey(UID) Then
                                    Dim xAPTOTimer = New classes.xAPTimeoutTimer
                                    xAPTOTimer.UID = UID
                                    xAPTimeoutTimerDictionary.Add(UID, xAPTOTimer)
                                    xAPTimeoutTimerDictionary(UID).Start(TwoTimeoutTrigger.Timeout) 'Start with the Timeout value in the trigger.
                                End If
                            End If
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            xapGlobal.hsWritelog("draviNor", "InitializeTriggers " & ex.Message)

        End Try
    End Sub

    Private Sub InitializeActions()
        Dim Actions As IPlugInAPI.strTrigActInfo()
        Dim TI As IPlugInAPI.strTrigActInfo
        Dim Act As strAction
        Actions = callback.GetActions("draviNor")

        For Each TI In Actions
            Act = GetActions(TI, TI.DataIn)
            If Act.Result = True Then
                If Act.ActObj Is Nothing = False Then
                    Add_Update_Action(Act.ActObj)
                End If
            End If
        Next

    End Sub

    Public Function InitIO(ByVal port As String) As String

        Dim sReturn As String = ""

        Try

            If gIOEnabled = False Then

                RegisterWebPage(sStatusPage, "", "")
                xapGlobal.hsWritelogFile("draviNor", "Build Links")
                InitializeTriggers()
                InitializeActions()
                xapGlobal.hsWritelogFile("draviNor", "Initialize Events")
                sReturn = InitHW(port)
                xapGlobal.BuildLinks()
                xapGlobal.hsWritelogFile("draviNor", "Initialize HW")

            End If

            gIOEnabled = True
            gInitComplete = True

            Return sReturn

        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

    Public Sub ShutdownIO()
        '
        Try

            Try
                hs.SaveEventsDevices()
                Database.SaveMessageDictionary()
                WritelogFile.StopTrace()

            Catch ex As Exception
                xapGlobal.hsWritelog("draviNor", "ShutdownIO could not save devices")
            End Try

            XapAppModule.gShutdown = True

        Catch ex As Exception
            xapGlobal.hsWritelog("draviNor", "Error ending draviNor Plug-In")
        End Try

    End Sub

    Public Function postBackProc(ByVal page As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String

        WebPage = StatusPage
        Return WebPage.postBackProc(page, data, user, userRights)

    End Function

    Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String
        WebPage = StatusPage

        Return WebPage.GetPagePlugin(pageName, user, userRights, queryString)

    End Function

End Class
