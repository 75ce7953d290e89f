Imports System.Management
Imports Reboot_To_Menu.ROOT.WMI

Public Class BcdStoreTests
    ''' <summary>
    ''' Object type passed to every CreateObject and EnumerateObjects call in these tests; an opened
    ''' object must read it back from its Type property.
    ''' </summary>
    Private Const BootApp As UInteger = &H10200003UI
    ''' <summary>
    ''' Each test class instance creates its own random folder under the temp path as the field
    ''' initializes, and xUnit builds a new instance for each test, so store files from different
    ''' tests never share a name.
    ''' </summary>
    Private ReadOnly folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName

    Private Function NewId() As String
        ' The "B" format gives the braced GUID text, and object ids are compared in that form when
        ' read back from "Id".
        Return Guid.NewGuid().ToString("B")
    End Function

    <Fact>
    Public Sub BindsToTheSystemStoreAndRefusesOtherClasses()
        ' An empty FilePath binds to the system store, so the WMI path must end with the empty key
        ' value.
        Dim store As New BcdStore("")
        Assert.Equal("", store.FilePath)
        Assert.Equal("BcdStore", store.SystemProperties.CLASS)
        Assert.EndsWith("BcdStore.FilePath=""""", store.SystemProperties.PATH)
        Dim created As ManagementBaseObject = Nothing
        Assert.True(store.CreateObject(NewId(), BootApp, created))
        ' The created object is not of class BcdStore, so both constructors must throw
        ' ArgumentException rather than bind to it.
        Assert.Throws(Of ArgumentException)(Function() New BcdStore(New ManagementPath(CStr(created("__PATH")))))
        Assert.Throws(Of ArgumentException)(Function() New BcdStore(CType(created, ManagementObject)))
    End Sub

    <Fact>
    Public Sub ListsCreatesAndDeletesStores()
        Dim file As String = IO.Path.Combine(folder, "listed.bcd")
        ' CreateInstance gives an unsaved instance: the key has to be set through LateBoundObject
        ' before CommitObject, and only then does the store show up in GetInstances.
        Dim store As BcdStore = BcdStore.CreateInstance()
        store.LateBoundObject("FilePath") = file
        store.CommitObject()
        Assert.Contains(file, BcdStore.GetInstances().Cast(Of BcdStore)().Select(Function(s) s.FilePath))
        Assert.Equal({file}, BcdStore.GetInstances("FilePath = '" & file & "'").Cast(Of BcdStore)().Select(Function(s) s.FilePath))
        Dim bound As New BcdStore(file)
        bound.Delete()
        Assert.Empty(BcdStore.GetInstances("FilePath = '" & file & "'"))
        Dim objects() As ManagementBaseObject = {}
        ' After Delete the wrapper still exists, but enumerating through it fails: the call
        ' returns False and also sets objects from an empty array to Nothing.
        Assert.False(bound.EnumerateObjects(BootApp, objects) OrElse objects IsNot Nothing)
    End Sub

    <Fact>
    Public Sub CreatesOpensListsDeletesAndCopiesObjects()
        Dim store As New BcdStore("")
        Dim id As String = NewId()
        Dim found As ManagementBaseObject = Nothing
        Assert.True(store.CreateObject(id, BootApp, found))
        ' A second create with an id that already exists must fail.
        Assert.False(store.CreateObject(id, BootApp, found))
        Assert.True(store.OpenObject(id, found))
        Assert.Equal(BootApp, CUInt(found("Type")))
        Dim objects() As ManagementBaseObject = Nothing
        Assert.True(store.EnumerateObjects(BootApp, objects))
        Assert.Contains(id, objects.Select(Function(o) CStr(o("Id"))))
        Assert.True(store.DeleteObject(id))
        Assert.False(store.OpenObject(id, found))
        ' A failed open clears the out parameter to Nothing rather than leaving the earlier object
        ' in it.
        Assert.Null(found)

        Dim source As String = IO.Path.Combine(folder, "source.bcd")
        Dim sourceStore As ManagementBaseObject = Nothing
        Assert.True(BcdStore.CreateStore(source, sourceStore))
        ' CreateStore hands back the new store as a base object; cast to ManagementObject, the
        ' wrapper can call methods on it (compare StoreWrappedAsABaseObjectReachesNoMethod).
        Dim other As New BcdStore(CType(sourceStore, ManagementObject))
        Dim one As String = NewId(), two As String = NewId()
        Assert.True(other.CreateObject(one, BootApp, found) AndAlso other.CreateObject(two, BootApp, found))
        ' Copies object one from the file store into the system store, and the copy keeps its id.
        Assert.True(store.CopyObject(0, one, source, found))
        Assert.Equal(one, CStr(found("Id")))
        ' An id that isn't in the source store makes the copy fail.
        Assert.False(store.CopyObject(0, NewId(), source, found))
        ' CopyObjects brings every object of the type across, so object two, never copied singly,
        ' can now be opened.
        Assert.True(store.CopyObjects(0, source, BootApp))
        Assert.True(store.OpenObject(two, found))
        ' A source file that doesn't exist makes the bulk copy return False.
        Assert.False(store.CopyObjects(0, IO.Path.Combine(folder, "missing.bcd"), BootApp))
    End Sub

    <Fact>
    Public Sub ExportsImportsAndKnowsTheSystemDevice()
        Dim store As New BcdStore("")
        Dim id As String = NewId()
        Dim found As ManagementBaseObject = Nothing
        Assert.True(store.CreateObject(id, BootApp, found))
        Dim file As String = IO.Path.Combine(folder, "export.bcd")
        ' The export is taken while id exists; deleting it and then importing the file brings it
        ' back, which the open below checks.
        Assert.True(BcdStore.ExportStore(file))
        Assert.True(store.DeleteObject(id))
        Assert.True(BcdStore.ImportStore(file))
        Assert.True(store.OpenObject(id, found))
        Assert.False(BcdStore.ImportStoreWithFlags(IO.Path.Combine(folder, "missing.bcd"), 0))
        ' CreateStore refuses the path because the export above already wrote a file there.
        Assert.False(BcdStore.CreateStore(file, found))

        Dim disk As String = Nothing, partition As String = Nothing
        ' Before any system store device is set, GetSystemDisk fails.
        Assert.False(BcdStore.GetSystemDisk(disk))
        Assert.True(BcdStore.SetSystemStoreDevice("\Device\Harddisk0\Partition1"))
        Assert.True(BcdStore.GetSystemPartition(partition))
        Assert.Equal("\Device\Harddisk0\Partition1", partition)
        Assert.True(BcdStore.GetSystemDisk(disk))
        ' The expected disk is the partition path with its last part dropped:
        ' \Device\Harddisk0\Partition1 gives \Device\Harddisk0.
        Assert.Equal("\Device\Harddisk0", disk)
    End Sub

    <Fact>
    Public Sub StoreWrappedAsABaseObjectReachesNoMethod()
        Dim opened As ManagementBaseObject = Nothing
        Assert.True(BcdStore.OpenStore("", opened))
        Dim found As ManagementBaseObject = Nothing
        ' Wrapped as a plain base object, the store has no Path, so its method calls return False;
        ' the same object cast to ManagementObject succeeds.
        Dim embedded As New BcdStore(opened)
        Assert.Null(embedded.Path)
        Assert.False(embedded.CreateObject(NewId(), BootApp, found))
        Assert.True(New BcdStore(CType(opened, ManagementObject)).CreateObject(NewId(), BootApp, found))
        ' OpenStore on a file that doesn't exist returns False.
        Assert.False(BcdStore.OpenStore(IO.Path.Combine(folder, "missing.bcd"), opened))
    End Sub
End Class
