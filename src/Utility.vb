' Defines two typed wrappers over DictionaryBase that store values under String keys, one for
' String values and one for Date values, plus an internal StringBuilder wrapper for building text
' piece by piece. Each dictionary casts stored values back to its own type when they are read
' through the default Item property, while Add, Remove, ContainsKey and ClearAll pass straight
' through to the inner dictionary. FastString is created with New, filled through Add, read
' through Value, emptied with Reset for reuse, and disposed last.
Option Strict On
Option Explicit On 

Public Class StringDictionary
    Inherits System.Collections.DictionaryBase

    ''' <summary>
    ''' Reading a key that is absent returns Nothing instead of throwing, because the underlying
    ''' Hashtable yields Nothing for missing keys; assigning to a key adds it or overwrites its
    ''' value.
    ''' </summary>
    Default Public Property Item(ByVal key As String) As String
        Get
            Return CType(Dictionary(key), String)
        End Get
        Set(ByVal Value As String)
            Dictionary(key) = Value
        End Set
    End Property
    Public ReadOnly Property Keys() As System.Collections.ICollection
        Get
            Return Dictionary.Keys
        End Get
    End Property
    Public ReadOnly Property Values() As System.Collections.ICollection
        Get
            Return Dictionary.Values
        End Get
    End Property
    Public ReadOnly Property SyncRoot() As Object
        Get
            Return Dictionary.SyncRoot
        End Get
    End Property
    ''' <summary>
    ''' Unlike assigning through Item, adding a key that is already present throws an
    ''' ArgumentException.
    ''' </summary>
    Public Sub Add(ByVal key As String, ByVal value As String)
        Call Dictionary.Add(key, value)
    End Sub
    Public Function ContainsKey(ByVal key As String) As Boolean
        Return Dictionary.Contains(key)
    End Function
    Public Sub Remove(ByVal key As String)
        Call Dictionary.Remove(key)
    End Sub

    Public Sub ClearAll()
        Call Dictionary.Clear()
    End Sub


End Class

Public Class DateDictionary
    Inherits System.Collections.DictionaryBase

    Default Public Property Item(ByVal key As String) As Date
        Get
            Return CType(Dictionary(key), Date)
        End Get
        Set(ByVal Value As Date)
            Dictionary(key) = Value
        End Set
    End Property
    Public ReadOnly Property Keys() As System.Collections.ICollection
        Get
            Return Dictionary.Keys
        End Get
    End Property
    Public ReadOnly Property Values() As System.Collections.ICollection
        Get
            Return Dictionary.Values
        End Get
    End Property
    Public ReadOnly Property SyncRoot() As Object
        Get
            Return Dictionary.SyncRoot
        End Get
    End Property
    Public Sub Add(ByVal key As String, ByVal value As String)
        Call Dictionary.Add(key, value)
    End Sub
    Public Function ContainsKey(ByVal key As String) As Boolean
        Return Dictionary.Contains(key)
    End Function
    Public Sub Remove(ByVal key As String)
        Call Dictionary.Remove(key)
    End Sub

    Public Sub ClearAll()
        Call Dictionary.Clear()
    End Sub
End Class


Friend Class FastString
    Implements IDisposable
    Private oString As New System.Text.StringBuilder


    Private Sub Initialize()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' As a Static local in an instance method, this flag is kept per object, so a second call
        ' to Dispose does nothing.
        Static disposedValue As Boolean = False ' To detect redundant calls

        If Not disposedValue Then
            disposedValue = True
            ' Once disposed, Add, Value and Reset must not be called, because the builder
            ' is gone.
            oString = Nothing
        End If
    End Sub

    Public Sub New()
    End Sub
    Public Sub Reset()
        ' The length check skips the Remove call when the builder is already empty; after a reset,
        ' Value returns an empty string.
        If oString.Length > 0 Then
            oString.Remove(0, oString.Length)
        End If
    End Sub
    Public ReadOnly Property Value() As String
        Get
            Return Me.oString.ToString
        End Get
    End Property
    Public Sub Add(ByVal strValue As String)
        Me.oString.Append(strValue)
    End Sub

End Class
