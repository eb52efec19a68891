' Wraps a Hashtable as a key-value bag for request data, exposed through _REQUESTDATA.
Imports System.Runtime.InteropServices
<Guid("8280B7FB-66F2-4A1F-BDAD-497B9F749314"), _
ClassInterface(ClassInterfaceType.None), ProgId("ZALDALIN.REQUESTDATA")> _
 Public Class REQUESTDATA
    Implements _REQUESTDATA

    'memberS
    Private m_hashTable As Hashtable

    'constructor
    Public Sub New()
        m_hashTable = New Hashtable
    End Sub

    'methods
    Public Sub Add(ByVal p_Key As Object, ByVal p_Value As Object) Implements _REQUESTDATA.Add
        ' Keeps the first value stored for a key and silently ignores any later Add for that key;
        ' use Item to overwrite.
        If m_hashTable.ContainsKey(p_Key) = False Then
            m_hashTable.Add(p_Key, p_Value)
        End If
    End Sub

    'properties
    Default Public Property Item(ByVal p_Key As Object) As Object
        Get
            ' A missing key reads as Nothing rather than raising an error.
            item = m_hashTable.Item(p_Key)
        End Get
        Set(ByVal Value As Object)
            ' Setting adds the key when it is absent and replaces its value when it is present.
            m_hashTable.Item(p_Key) = Value
        End Set
    End Property


    Public ReadOnly Property Keys() As Object Implements _REQUESTDATA.Keys
        Get
            Keys = m_hashTable.Keys
        End Get
    End Property

    Public Function ContainsKey(ByVal p_Key As Object) As Boolean Implements _REQUESTDATA.ContainsKey
        ContainsKey = m_hashTable.ContainsKey(p_Key)
    End Function


End Class
