' Stand-in for WMI (System.Management), for Mono on machines without WMI: only the types and
' members that the project's WMI wrappers call. Objects and methods are served by BcdProvider.
Imports System.Collections.Generic

Namespace System.Management

    Public Class ObjectGetOptions
    End Class

    Public Class PutOptions
    End Class

    Public Class InvokeMethodOptions
    End Class

    Public Class EnumerationOptions
        Public Property EnsureLocatable As Boolean
    End Class

    Public Class ManagementScope
        Public Property Path As New ManagementPath()
    End Class

    ''' <summary>
    ''' An object path: [\\server\]namespace:class[.key="value",...]. Key values are taken as
    ''' they stand between the quotes.
    ''' </summary>
    Public Class ManagementPath
        Public Property NamespacePath As String = ""
        Public Property ClassName As String = ""
        Friend Keys As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal path As String)
            Dim eq As Integer = path.IndexOf("="c)
            Dim head As String = If(eq < 0, path, path.Substring(0, eq))
            Dim colon As Integer = head.LastIndexOf(":"c)
            If colon >= 0 Then
                NamespacePath = head.Substring(0, colon)
                If NamespacePath.StartsWith("\\") Then NamespacePath = NamespacePath.Substring(NamespacePath.IndexOf("\"c, 2) + 1)
            End If
            Dim dot As Integer = path.IndexOf("."c, colon + 1)
            If dot < 0 OrElse (eq >= 0 AndAlso dot > eq) Then
                ClassName = path.Substring(colon + 1)
            Else
                ClassName = path.Substring(colon + 1, dot - colon - 1)
                Keys = path.Substring(dot + 1)
            End If
        End Sub

        ''' <summary>The key values of the path, by name.</summary>
        Friend Function KeyValues() As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim rest As String = Keys
            While rest.Contains("=")
                Dim eq As Integer = rest.IndexOf("="c)
                Dim name As String = rest.Substring(0, eq).Trim()
                rest = rest.Substring(eq + 1)
                Dim value As String
                If rest.StartsWith("""") Then
                    Dim close As Integer = rest.IndexOf(""""c, 1)
                    value = rest.Substring(1, close - 1)
                    rest = rest.Substring(close + 1)
                Else
                    Dim comma As Integer = rest.IndexOf(","c)
                    value = If(comma < 0, rest, rest.Substring(0, comma))
                    rest = If(comma < 0, "", rest.Substring(comma))
                End If
                result(name) = value
                rest = rest.TrimStart(","c)
            End While
            Return result
        End Function

        Public Overrides Function ToString() As String
            Return NamespacePath & ":" & ClassName & If(Keys = "", "", "." & Keys)
        End Function
    End Class

    Public Class PropertyData
        Public Property Value As Object
    End Class

    Public Class PropertyDataCollection
        Private ReadOnly owner As ManagementBaseObject

        Friend Sub New(ByVal owner As ManagementBaseObject)
            Me.owner = owner
        End Sub

        Default Public ReadOnly Property Item(ByVal propertyName As String) As PropertyData
            Get
                Return New PropertyData With {.Value = owner(propertyName)}
            End Get
        End Property
    End Class

    Public Class ManagementBaseObject
        Friend Values As Dictionary(Of String, Object)

        Friend Sub New(ByVal values As Dictionary(Of String, Object))
            Me.Values = values
        End Sub

        Friend Overridable Function GetValues() As Dictionary(Of String, Object)
            Return Values
        End Function

        Default Public Property Item(ByVal propertyName As String) As Object
            Get
                Dim value As Object = Nothing
                ' An unknown property name throws KeyNotFoundException here, while the real
                ' indexer throws a ManagementException.
                If Not GetValues().TryGetValue(propertyName, value) Then Throw New KeyNotFoundException("Not found: " & propertyName)
                Return value
            End Get
            Set(ByVal value As Object)
                GetValues()(propertyName) = value
            End Set
        End Property

        Public ReadOnly Property Properties As PropertyDataCollection
            Get
                Return New PropertyDataCollection(Me)
            End Get
        End Property

        Public ReadOnly Property ClassPath As ManagementPath
            Get
                Return New ManagementPath(CStr(Me("__NAMESPACE")) & ":" & CStr(Me("__CLASS")))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' An instance: bound to an object by its path, whose properties are read when first used,
    ''' or new and held in memory until Put.
    ''' </summary>
    Public Class ManagementObject
        Inherits ManagementBaseObject

        Private _path As ManagementPath

        Public Property Scope As ManagementScope

        ''' <summary>
        ''' The scope is kept but never used, since only the path decides what BcdProvider fetches;
        ''' the real object connects through its scope.
        ''' </summary>
        Public Sub New(ByVal scope As ManagementScope, ByVal path As ManagementPath, ByVal options As ObjectGetOptions)
            MyBase.New(Nothing)
            Me.Scope = scope
            _path = path
        End Sub

        Friend Sub New(ByVal values As Dictionary(Of String, Object), ByVal path As ManagementPath)
            MyBase.New(values)
            _path = path
        End Sub

        Public Property Path As ManagementPath
            Get
                Return _path
            End Get
            Set(ByVal value As ManagementPath)
                _path = value
                Values = Nothing
            End Set
        End Property

        Friend Overrides Function GetValues() As Dictionary(Of String, Object)
            If Values Is Nothing Then Values = BcdProvider.Fetch(_path)
            Return Values
        End Function

        ''' <summary>
        ''' This is a Sub here, while the real Put returns the ManagementPath of the written object;
        ''' this stub only stores that path in Path.
        ''' </summary>
        Public Sub Put()
            _path = BcdProvider.Put(Me)
        End Sub

        Public Sub Put(ByVal options As PutOptions)
            Put()
        End Sub

        Public Sub Delete()
            BcdProvider.Delete(Me)
        End Sub

        ''' <summary>
        ''' Every method name gives the same empty, case-insensitive set that accepts any parameter
        ''' name, unlike the real call, which gives the method's declared in-parameters.
        ''' </summary>
        Public Function GetMethodParameters(ByVal methodName As String) As ManagementBaseObject
            Return New ManagementBaseObject(New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase))
        End Function

        Public Function InvokeMethod(ByVal methodName As String, ByVal inParameters As ManagementBaseObject, ByVal options As InvokeMethodOptions) As ManagementBaseObject
            Return BcdProvider.Invoke(Me, methodName, If(inParameters, GetMethodParameters(methodName)))
        End Function
    End Class

    Public Class ManagementClass
        Inherits ManagementObject

        Public Sub New(ByVal scope As ManagementScope, ByVal path As ManagementPath, ByVal options As ObjectGetOptions)
            MyBase.New(scope, path, options)
        End Sub

        Public Function GetInstances(ByVal options As EnumerationOptions) As ManagementObjectCollection
            ' This always gives the BcdStore instances, whatever class path this object was made
            ' with; the real call enumerates instances of its own class.
            Return BcdProvider.Instances(Nothing)
        End Function

        Public Function CreateInstance() As ManagementObject
            Return BcdProvider.NewStore()
        End Function
    End Class

    Public Class ManagementObjectCollection
        Private ReadOnly items As List(Of ManagementBaseObject)

        Friend Sub New(ByVal items As List(Of ManagementBaseObject))
            Me.items = items
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Public ReadOnly Property IsSynchronized As Boolean
            Get
                Return False
            End Get
        End Property

        Public Sub CopyTo(ByVal array As Array, ByVal index As Integer)
            CType(items, ICollection).CopyTo(array, index)
        End Sub

        Public Function GetEnumerator() As ManagementObjectEnumerator
            Return New ManagementObjectEnumerator(items)
        End Function

        Public Class ManagementObjectEnumerator
            Private ReadOnly items As List(Of ManagementBaseObject)
            Private position As Integer = -1

            Friend Sub New(ByVal items As List(Of ManagementBaseObject))
                Me.items = items
            End Sub

            Public ReadOnly Property Current As ManagementBaseObject
                Get
                    Return items(position)
                End Get
            End Property

            Public Function MoveNext() As Boolean
                position += 1
                Return position < items.Count
            End Function

            Public Sub Reset()
                position = -1
            End Sub
        End Class
    End Class

    Public Class SelectQuery
        Friend ReadOnly Condition As String

        Public Sub New(ByVal className As String, ByVal condition As String, ByVal selectedProperties As String())
            ' Only the condition is kept and the class name and selected properties are dropped,
            ' unlike the real SelectQuery, which builds its WQL from all three.
            Me.Condition = condition
        End Sub
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly query As SelectQuery

        Public Property Options As EnumerationOptions

        ''' <summary>
        ''' The scope is ignored, and Get always searches the BcdStore instances, since the query
        ''' keeps no class.
        ''' </summary>
        Public Sub New(ByVal scope As ManagementScope, ByVal query As SelectQuery)
            Me.query = query
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Return BcdProvider.Instances(query.Condition)
        End Function
    End Class

End Namespace
