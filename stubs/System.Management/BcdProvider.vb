' Stand-in for the WMI BcdStore provider (root\WMI): stores keyed by file path, "" being the
' system store, each holding BCD objects (Id, Type). A store file is a plain text file with
' a line "Id<TAB>Type" for each object; the system store is held in memory.
Imports System.Collections.Generic
Imports System.IO
Imports System.Text.RegularExpressions

Namespace System.Management

    Friend Module BcdProvider
        ''' <summary>
        ''' The system store lives only in this process's memory and starts empty, so it is lost
        ''' when the program ends; the real system store persists on disk.
        ''' </summary>
        Private systemStore As New Dictionary(Of String, UInteger)(StringComparer.OrdinalIgnoreCase)
        Private systemPartition As String
        Private ReadOnly storeFiles As New List(Of String)

        Private Function Load(ByVal file As String) As Dictionary(Of String, UInteger)
            If file = "" Then Return systemStore
            If Not IO.File.Exists(file) Then Return Nothing
            Dim objects As New Dictionary(Of String, UInteger)(StringComparer.OrdinalIgnoreCase)
            ' Store files are read here as tab-separated text lines; real BCD store files are
            ' registry hives, which this reader does not understand.
            For Each line As String In IO.File.ReadAllLines(file)
                Dim parts As String() = line.Split(ControlChars.Tab)
                If parts.Length = 2 Then objects(parts(0)) = UInteger.Parse(parts(1))
            Next
            Return objects
        End Function

        Private Sub Save(ByVal file As String, ByVal objects As Dictionary(Of String, UInteger))
            If file = "" Then
                systemStore = objects
            Else
                Dim lines As New List(Of String)
                For Each o As KeyValuePair(Of String, UInteger) In objects
                    lines.Add(o.Key & ControlChars.Tab & o.Value)
                Next
                IO.File.WriteAllLines(file, lines)
                If Not storeFiles.Contains(file) Then storeFiles.Add(file)
            End If
        End Sub

        Private Function Values(ByVal className As String, ByVal relPath As String, ByVal properties As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
            Dim v As New Dictionary(Of String, Object)(properties, StringComparer.OrdinalIgnoreCase)
            v("__GENUS") = 2
            v("__CLASS") = className
            v("__SUPERCLASS") = Nothing
            v("__DYNASTY") = className
            v("__RELPATH") = relPath
            v("__PROPERTY_COUNT") = properties.Count
            v("__DERIVATION") = New String() {}
            v("__SERVER") = Environment.MachineName
            v("__NAMESPACE") = "root\WMI"
            v("__PATH") = If(relPath Is Nothing, Nothing, "\\" & Environment.MachineName & "\root\WMI:" & relPath)
            Return v
        End Function

        Private Function StoreObject(ByVal file As String) As ManagementObject
            Dim relPath As String = "BcdStore.FilePath=""" & file & """"
            Return New ManagementObject(Values("BcdStore", relPath, New Dictionary(Of String, Object) From {{"FilePath", file}}), New ManagementPath("root\WMI:" & relPath))
        End Function

        Private Function BcdObject(ByVal file As String, ByVal id As String, ByVal type As UInteger) As ManagementObject
            Dim relPath As String = "BcdObject.Id=""" & id & """,StoreFilePath=""" & file & """"
            Return New ManagementObject(Values("BcdObject", relPath, New Dictionary(Of String, Object) From {{"Id", id}, {"StoreFilePath", file}, {"Type", type}}), New ManagementPath("root\WMI:" & relPath))
        End Function

        Friend Function NewStore() As ManagementObject
            Return New ManagementObject(Values("BcdStore", Nothing, New Dictionary(Of String, Object) From {{"FilePath", Nothing}}), Nothing)
        End Function

        ''' <summary>The properties of the object that a path names.</summary>
        Friend Function Fetch(ByVal path As ManagementPath) As Dictionary(Of String, Object)
            Dim keys As Dictionary(Of String, String) = path.KeyValues()
            If String.Equals(path.ClassName, "BcdStore", StringComparison.OrdinalIgnoreCase) AndAlso keys.ContainsKey("FilePath") Then
                If Load(keys("FilePath")) IsNot Nothing Then Return StoreObject(keys("FilePath")).Values
            ElseIf String.Equals(path.ClassName, "BcdObject", StringComparison.OrdinalIgnoreCase) AndAlso keys.ContainsKey("Id") AndAlso keys.ContainsKey("StoreFilePath") Then
                Dim objects As Dictionary(Of String, UInteger) = Load(keys("StoreFilePath"))
                If objects IsNot Nothing AndAlso objects.ContainsKey(keys("Id")) Then Return BcdObject(keys("StoreFilePath"), keys("Id"), objects(keys("Id"))).Values
            End If
            ' A missing store or object throws InvalidOperationException here; real WMI throws a
            ' ManagementException with the NotFound code.
            Throw New InvalidOperationException("Not found: " & path.ToString())
        End Function

        ''' <summary>The stores, the system store first, that meet a WQL condition such as FilePath = 'x'.</summary>
        Friend Function Instances(ByVal condition As String) As ManagementObjectCollection
            Dim result As New List(Of ManagementBaseObject)
            Dim files As New List(Of String)
            If systemStore IsNot Nothing Then files.Add("")
            files.AddRange(storeFiles.FindAll(AddressOf IO.File.Exists))
            For Each file As String In files
                Dim store As ManagementObject = StoreObject(file)
                If Meets(store, condition) Then result.Add(store)
            Next
            Return New ManagementObjectCollection(result)
        End Function

        Private Function Meets(ByVal obj As ManagementBaseObject, ByVal condition As String) As Boolean
            If String.IsNullOrEmpty(condition) Then Return True
            ' Only a single comparison of one property with a quoted string, using =, <> or !=, is
            ' understood here; real WQL conditions can also combine comparisons with AND, OR and
            ' NOT and use LIKE, which this stub does not evaluate.
            Dim m As Match = Regex.Match(condition, "^\s*(\w+)\s*(=|<>|!=)\s*(['""])(.*)\3\s*$")
            If Not m.Success Then Throw New ArgumentException("Invalid query: " & condition)
            Dim equal As Boolean = String.Equals(CStr(obj(m.Groups(1).Value)), m.Groups(4).Value.Replace("\\", "\"), StringComparison.OrdinalIgnoreCase)
            Return equal = (m.Groups(2).Value = "=")
        End Function

        ''' <summary>Writes a new or changed store; its path is that of the store.</summary>
        Friend Function Put(ByVal store As ManagementObject) As ManagementPath
            Dim file As String = CStr(store("FilePath"))
            If file Is Nothing OrElse Not String.Equals(CStr(store("__CLASS")), "BcdStore", StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("Invalid object")
            Save(file, If(Load(file), New Dictionary(Of String, UInteger)(StringComparer.OrdinalIgnoreCase)))
            Return StoreObject(file).Path
        End Function

        Friend Sub Delete(ByVal store As ManagementObject)
            Dim file As String = CStr(store("FilePath"))
            If file = "" Then
                systemStore = Nothing
            Else
                storeFiles.Remove(file)
                IO.File.Delete(file)
            End If
        End Sub

        Friend Function Invoke(ByVal target As ManagementObject, ByVal method As String, ByVal args As ManagementBaseObject) As ManagementBaseObject
            Dim a As Dictionary(Of String, Object) = args.Values
            Dim out As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Dim ok As Boolean = False
            Dim fileArgument As Object = Nothing
            a.TryGetValue("File", fileArgument)
            Dim storeFile As String = CStr(fileArgument)
            Select Case method
                Case "OpenStore"
                    ok = Load(storeFile) IsNot Nothing
                    If ok AndAlso storeFile <> "" AndAlso Not storeFiles.Contains(storeFile) Then storeFiles.Add(storeFile)
                    out("Store") = If(ok, StoreObject(storeFile), Nothing)
                Case "CreateStore"
                    ok = storeFile <> "" AndAlso Not File.Exists(storeFile)
                    If ok Then Save(storeFile, New Dictionary(Of String, UInteger))
                    out("Store") = If(ok, StoreObject(storeFile), Nothing)
                Case "ImportStore", "ImportStoreWithFlags"
                    Dim objects As Dictionary(Of String, UInteger) = If(storeFile = "", Nothing, Load(storeFile))
                    ok = objects IsNot Nothing
                    If ok Then systemStore = objects
                Case "ExportStore"
                    ok = systemStore IsNot Nothing AndAlso storeFile <> ""
                    If ok Then Save(storeFile, systemStore)
                Case "DeleteSystemStore"
                    ok = systemStore IsNot Nothing
                    systemStore = Nothing
                Case "SetSystemStoreDevice"
                    ok = Not String.IsNullOrEmpty(CStr(a("Partition")))
                    If ok Then systemPartition = CStr(a("Partition"))
                Case "GetSystemPartition"
                    ok = systemPartition IsNot Nothing
                    out("Partition") = systemPartition
                Case "GetSystemDisk"
                    ok = systemPartition IsNot Nothing
                    ' No disk is queried, unlike the real provider, which reports the disk holding
                    ' the system partition: the text of the partition is cut before its last
                    ' backslash, and a partition without a backslash gives an empty string.
                    out("Disk") = If(ok, systemPartition.Substring(0, Math.Max(0, systemPartition.LastIndexOf("\"c))), Nothing)
                Case Else
                    ok = InvokeOnStore(CStr(target("FilePath")), method, a, out)
            End Select
            out("ReturnValue") = ok
            Return New ManagementBaseObject(out)
        End Function

        Private Function InvokeOnStore(ByVal file As String, ByVal method As String, ByVal a As Dictionary(Of String, Object), ByVal out As Dictionary(Of String, Object)) As Boolean
            Dim objects As Dictionary(Of String, UInteger) = Load(file)
            out(If(method = "EnumerateObjects", "Objects", "Object")) = Nothing
            If objects Is Nothing Then Return False
            Select Case method
                Case "OpenObject"
                    If Not objects.ContainsKey(CStr(a("Id"))) Then Return False
                    out("Object") = BcdObject(file, CStr(a("Id")), objects(CStr(a("Id"))))
                    Return True
                Case "CreateObject"
                    Return AddObject(file, objects, CStr(a("Id")), CUInt(a("Type")), out)
                Case "DeleteObject"
                    If Not objects.Remove(CStr(a("Id"))) Then Return False
                Case "EnumerateObjects"
                    Dim found As New List(Of ManagementBaseObject)
                    For Each o As KeyValuePair(Of String, UInteger) In objects
                        If o.Value = CUInt(a("Type")) Then found.Add(BcdObject(file, o.Key, o.Value))
                    Next
                    out("Objects") = found.ToArray()
                    Return True
                Case "CopyObject"
                    Dim source As Dictionary(Of String, UInteger) = Load(CStr(a("SourceStoreFile")))
                    If source Is Nothing OrElse Not source.ContainsKey(CStr(a("SourceId"))) Then Return False
                    Return AddObject(file, objects, CStr(a("SourceId")), source(CStr(a("SourceId"))), out)
                Case "CopyObjects"
                    Dim source As Dictionary(Of String, UInteger) = Load(CStr(a("SourceStoreFile")))
                    If source Is Nothing Then Return False
                    For Each o As KeyValuePair(Of String, UInteger) In source
                        If o.Value = CUInt(a("Type")) Then objects(o.Key) = o.Value
                    Next
                ' Objects here carry only an Id and a Type; the real BcdObject also holds
                ' elements, read and written through its own methods such as GetElement, none of
                ' which this stub knows.
                Case Else
                    Throw New InvalidOperationException("Invalid method: " & method)
            End Select
            Save(file, objects)
            Return True
        End Function

        Private Function AddObject(ByVal file As String, ByVal objects As Dictionary(Of String, UInteger), ByVal id As String, ByVal type As UInteger, ByVal out As Dictionary(Of String, Object)) As Boolean
            If String.IsNullOrEmpty(id) OrElse objects.ContainsKey(id) Then Return False
            objects(id) = type
            Save(file, objects)
            out("Object") = BcdObject(file, id, type)
            Return True
        End Function
    End Module

End Namespace
