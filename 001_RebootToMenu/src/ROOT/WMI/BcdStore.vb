' Wraps the WMI BcdStore class in the root\WMI namespace as a .NET component, so callers use typed
' members instead of raw System.Management calls. Each BcdStore wrapper holds one WMI object:
' either a bound ManagementObject or an embedded ManagementBaseObject. The curObj field points at
' whichever one is active, and property reads, system properties and class-name checks all go
' through it. Instance methods invoke WMI methods on the bound object and return False without
' contacting WMI in embedded mode. Shared methods invoke class-level methods through StaticScope.
' GetInstances and CreateInstance choose a scope and return wrappers, and BcdStoreCollection wraps
' each result as it is read.
Imports System
Imports System.ComponentModel
Imports System.Management
Imports System.Collections
Imports System.Globalization

Namespace ROOT.WMI
Public Class BcdStore
    Inherits System.ComponentModel.Component

    ''' <summary>
    ''' Typed view of the double-underscore WMI system properties, built over whichever object is
    ''' active when the wrapper is constructed.
    ''' </summary>
    Private PrivateSystemProperties As ManagementSystemProperties

    ''' <summary>
    ''' The bound WMI object used by Scope, Path, CommitObject, Delete and every instance method
    ''' invocation; embedded wrappers never assign it and leave it Nothing.
    ''' </summary>
    Private PrivateLateBoundObject As ManagementObject

    ''' <summary>
    ''' Set to True by Initialize and exposed through AutoCommit; no member shown here reads it.
    ''' </summary>
    Private AutoCommitProp As Boolean

    ''' <summary>
    ''' Holds the object passed to the ManagementBaseObject constructor; it is set only in that
    ''' case, together with isEmbedded.
    ''' </summary>
    Private embeddedObj As System.Management.ManagementBaseObject

    ''' <summary>
    ''' Whichever of the two objects above is active; ManagementClassName, FilePath and
    ''' LateBoundObject all read through this single reference.
    ''' </summary>
    Private curObj As System.Management.ManagementBaseObject

    ''' <summary>
    ''' True only for wrappers built from a ManagementBaseObject; it switches Scope, Path,
    ''' CommitObject and the instance method wrappers into their no-op branches.
    ''' </summary>
    Private isEmbedded As Boolean

    ''' <summary>
    ''' Namespace and class name used by CreateInstance and the shared WMI methods, and as the
    ''' fallback value of ManagementClassName.
    ''' </summary>
    Shared CreatedWmiNamespace As String = "root\WMI"

    Shared CreatedClassName As String = "BcdStore"

    ' Private static scope
    Private Shared statMgmtScope As ManagementScope = Nothing

    ''' <summary>
    ''' Passes a Nothing path, so InitializeObject skips the class check and creates an unbound
    ''' ManagementObject with no key.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeObject(Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Binds to the store whose key is the given file path, turning it into a full object path
    ''' through ConstructPath before the usual class check.
    ''' </summary>
    Public Sub New(ByVal keyFilePath As String)
        MyBase.New()
        InitializeObject(Nothing, New ManagementPath(ConstructPath(keyFilePath)), Nothing)
    End Sub

    ''' <summary>
    ''' Same as the key-path constructor but against an explicit scope, which is also used when the
    ''' class check has to fetch the object.
    ''' </summary>
    Public Sub New(ByVal mgmtScope As ManagementScope, ByVal keyFilePath As String)
        MyBase.New()
        InitializeObject(mgmtScope, New ManagementPath(ConstructPath(keyFilePath)), Nothing)
    End Sub

    ''' <summary>
    ''' The remaining path-based constructors differ only in which of scope, path and get options
    ''' they pass; missing ones go to InitializeObject as Nothing.
    ''' </summary>
    Public Sub New(ByVal path As ManagementPath, ByVal getOptions As ObjectGetOptions)
        MyBase.New()
        InitializeObject(Nothing, path, getOptions)
    End Sub

    Public Sub New(ByVal mgmtScope As ManagementScope, ByVal path As ManagementPath)
        MyBase.New()
        InitializeObject(mgmtScope, path, Nothing)
    End Sub

    Public Sub New(ByVal path As ManagementPath)
        MyBase.New()
        InitializeObject(Nothing, path, Nothing)
    End Sub

    Public Sub New(ByVal mgmtScope As ManagementScope, ByVal path As ManagementPath, ByVal getOptions As ObjectGetOptions)
        MyBase.New()
        InitializeObject(mgmtScope, path, getOptions)
    End Sub

    ''' <summary>
    ''' Adopts an existing ManagementObject as the bound object. The class check runs before curObj
    ''' is set, so it compares against the fallback name BcdStore rather than the object's own
    ''' class.
    ''' </summary>
    Public Sub New(ByVal theObject As ManagementObject)
        MyBase.New()
        Initialize()
        If CheckIfProperClass(theObject) = True Then
            PrivateLateBoundObject = theObject
            PrivateSystemProperties = New ManagementSystemProperties(PrivateLateBoundObject)
            curObj = PrivateLateBoundObject
        Else
            Throw New ArgumentException("Class name does not match.")
        End If
    End Sub

    ''' <summary>
    ''' Wraps an object that has no WMI path of its own, such as a method output parameter. The
    ''' wrapper is marked embedded, so Scope and Path return Nothing and the method wrappers return
    ''' False.
    ''' </summary>
    Public Sub New(ByVal theObject As System.Management.ManagementBaseObject)
        MyBase.New()
        Initialize()
        If CheckIfProperClass(theObject) = True Then
            embeddedObj = theObject
            PrivateSystemProperties = New ManagementSystemProperties(theObject)
            curObj = embeddedObj
            isEmbedded = True
        Else
            Throw New ArgumentException("Class name does not match.")
        End If
    End Sub

    ''' <summary>
    ''' Fixed string that always reports root\WMI, independent of the scope the object was actually
    ''' bound through.
    ''' </summary>
    <Browsable(True)> _
    <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property OriginatingNamespace() As String
        Get
            Return "root\WMI"
        End Get
    End Property

    <Browsable(True)> _
    <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property ManagementClassName() As String
        Get
            ' Starts from the fallback name and replaces it with the live __CLASS value only when
            ' an object with a class path is attached.
            Dim strRet As String = CreatedClassName
            If (Not (curObj) Is Nothing) AndAlso (Not (curObj.ClassPath) Is Nothing) Then
                strRet = CType(curObj("__CLASS"), String)
                ' An object that reports no class, or an empty one, still yields BcdStore, so the
                ' class comparisons never match against a missing name.
                If ((strRet Is Nothing) OrElse (strRet Is (String.Empty))) Then
                    strRet = CreatedClassName
                End If
            End If
            Return strRet
        End Get
    End Property

    <Browsable(True)> _
    <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property SystemProperties() As ManagementSystemProperties
        Get
            Return PrivateSystemProperties
        End Get
    End Property

    ''' <summary>
    ''' Raw access to the active WMI object, for properties or methods this wrapper does not expose;
    ''' hidden from property browsers.
    ''' </summary>
    <Browsable(False)> _
    <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
     Public ReadOnly Property LateBoundObject() As System.Management.ManagementBaseObject
        Get
            Return curObj
        End Get
    End Property

    <Browsable(True)> _
    <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
    Public Property Scope() As ManagementScope
        Get
            ' Embedded objects have no scope of their own, so the getter returns Nothing and the
            ' setter ignores the value.
            If Not (isEmbedded) Then
                Return PrivateLateBoundObject.Scope
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As ManagementScope)
            If Not (isEmbedded) Then
                PrivateLateBoundObject.Scope = value
            End If
        End Set
    End Property

    <Browsable(False)> _
    <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
    Public Property AutoCommit() As Boolean
        Get
            Return AutoCommitProp
        End Get
        Set(ByVal value As Boolean)
            AutoCommitProp = value
        End Set
    End Property

    <Browsable(True)> _
    Public Property Path() As ManagementPath
        Get
            ' Reading the path of an embedded wrapper returns Nothing; setting it is silently
            ' ignored rather than rejected.
            If Not (isEmbedded) Then
                Return PrivateLateBoundObject.Path
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As ManagementPath)
            If Not (isEmbedded) Then
                ' A new path is checked with no scope or options; when its class name is not
                ' BcdStore, this means fetching the object it names before the assignment is
                ' allowed.
                If (CheckIfProperClass(Nothing, value, Nothing) <> True) Then
                    Throw New ArgumentException("Class name does not match.")
                End If
                PrivateLateBoundObject.Path = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shared by every wrapper and by the static methods; setting it changes the default scope for
    ''' all later GetInstances, CreateInstance and shared WMI calls in the process.
    ''' </summary>
    <Browsable(True)> _
    <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
    Public Shared Property StaticScope() As ManagementScope
        Get
            Return statMgmtScope
        End Get
        Set(ByVal value As ManagementScope)
            statMgmtScope = value
        End Set
    End Property

    <Browsable(True)> _
    <DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
    <Description("A BcdStore is uniquely identified by its file path. The system store is denoted via an empty file path.")> _
    Public ReadOnly Property FilePath() As String
        Get
            ' Read live from the active object on each call; the key value that ConstructPath
            ' places inside the object path.
            Return CType(curObj("FilePath"), String)
        End Get
    End Property

    ''' <summary>
    ''' Fast path: a path whose class name matches BcdStore, case-insensitively under the invariant
    ''' culture, passes without any WMI call. For example, a path from ConstructPath has class name
    ''' BcdStore and returns True immediately.
    ''' </summary>
    Private Function CheckIfProperClass(ByVal mgmtScope As ManagementScope, ByVal path As ManagementPath, ByVal OptionsParam As ObjectGetOptions) As Boolean
        If ((Not (path) Is Nothing) AndAlso (String.Compare(path.ClassName, Me.ManagementClassName, True, System.Globalization.CultureInfo.InvariantCulture) = 0)) Then
            Return True
        Else
            ' Any other path is resolved into a ManagementObject so that its real __CLASS and
            ' ancestry can be tested by the overload below.
            Return CheckIfProperClass(New ManagementObject(mgmtScope, path, OptionsParam))
        End If
    End Function

    ''' <summary>
    ''' Accepts the object when its own __CLASS matches the expected name, with the same
    ''' case-insensitive invariant comparison.
    ''' </summary>
    Private Function CheckIfProperClass(ByVal theObj As ManagementBaseObject) As Boolean
        If ((Not (theObj) Is Nothing) AndAlso (String.Compare(CType(theObj("__CLASS"), String), Me.ManagementClassName, True, System.Globalization.CultureInfo.InvariantCulture) = 0)) Then
            Return True
        Else
            ' Otherwise it walks the __DERIVATION array, which lists the object's ancestor
            ' classes, so an instance of a class derived from BcdStore is also accepted.
            Dim parentClasses As Array = CType(theObj("__DERIVATION"), Array)
            If (Not (parentClasses) Is Nothing) Then
                Dim count As Integer = 0
                count = 0
                Do While (count < parentClasses.Length)
                    ' Each ancestor name is compared in turn; the first match ends the search with
                    ' True, and if no element matches the result is False.
                    If (String.Compare(CType(parentClasses.GetValue(count), String), Me.ManagementClassName, True, System.Globalization.CultureInfo.InvariantCulture) = 0) Then
                        Return True
                    End If
                    count = (count + 1)
                Loop
            End If
        End If
        Return False
    End Function

    <Browsable(True)> _
    Public Sub CommitObject()
        ' Put writes the bound object's current properties back to WMI; it is required after
        ' CreateInstance before the new store exists there. Embedded wrappers skip the write.
        If Not (isEmbedded) Then
            PrivateLateBoundObject.Put()
        End If
    End Sub

    <Browsable(True)> _
    Public Sub CommitObject(ByVal putOptions As PutOptions)
        If Not (isEmbedded) Then
            PrivateLateBoundObject.Put(putOptions)
        End If
    End Sub

    ''' <summary>
    ''' Resets the flags at the start of every constructor path, before any object is attached.
    ''' </summary>
    Private Sub Initialize()
        AutoCommitProp = True
        isEmbedded = False
    End Sub

    ''' <summary>
    ''' Builds a key-based object path by placing the given value between double quotes after
    ''' FilePath=. For example, abc becomes root\WMI:BcdStore.FilePath="abc". The value is inserted
    ''' as given.
    ''' </summary>
    Private Shared Function ConstructPath(ByVal keyFilePath As String) As String
        Dim strPath As String = "root\WMI:BcdStore"
        strPath = String.Concat(strPath, String.Concat(".FilePath=", String.Concat("""", (keyFilePath + """"))))
        Return strPath
    End Function

    Private Sub InitializeObject(ByVal mgmtScope As ManagementScope, ByVal path As ManagementPath, ByVal getOptions As ObjectGetOptions)
        Initialize()
        ' A Nothing path skips the check entirely; a non-null path must name a BcdStore or a
        ' derived class, otherwise construction fails before any object is stored.
        If ((Not (path) Is Nothing) AndAlso (CheckIfProperClass(mgmtScope, path, getOptions) <> True)) Then
            Throw New ArgumentException("Class name does not match.")
        End If
        ' The object is created only after the check passes; System.Management resolves it on
        ' first access, not here.
        PrivateLateBoundObject = New ManagementObject(mgmtScope, path, getOptions)
        PrivateSystemProperties = New ManagementSystemProperties(PrivateLateBoundObject)
        curObj = PrivateLateBoundObject
    End Sub

    ''' <summary>
    ''' The parameterless and partial overloads all forward to the three-argument WQL form below,
    ''' with Nothing for the parts not supplied.
    ''' </summary>
    Public Shared Function GetInstances() As BcdStoreCollection
        Return GetInstances(Nothing, Nothing, Nothing)
    End Function

    Public Shared Function GetInstances(ByVal condition As String) As BcdStoreCollection
        Return GetInstances(Nothing, condition, Nothing)
    End Function

    Public Shared Function GetInstances(ByVal selectedProperties() As String) As BcdStoreCollection
        Return GetInstances(Nothing, Nothing, selectedProperties)
    End Function

    Public Shared Function GetInstances(ByVal condition As String, ByVal selectedProperties() As String) As BcdStoreCollection
        Return GetInstances(Nothing, condition, selectedProperties)
    End Function

    Public Shared Function GetInstances(ByVal mgmtScope As ManagementScope, ByVal enumOptions As EnumerationOptions) As BcdStoreCollection
        ' Scope choice: an explicit scope wins, then StaticScope, and only if both are Nothing is
        ' a new scope created and pointed at root\WMI.
        If (mgmtScope Is Nothing) Then
            If (statMgmtScope Is Nothing) Then
                mgmtScope = New ManagementScope
                mgmtScope.Path.NamespacePath = "root\WMI"
            Else
                mgmtScope = statMgmtScope
            End If
        End If
        Dim mgmtPath As New ManagementPath
        ' The class path is fixed to root\WMI:BcdStore regardless of the scope chosen above.
        mgmtPath.ClassName = "BcdStore"
        mgmtPath.NamespacePath = "root\WMI"
        Dim ClsObj As New ManagementClass(mgmtScope, mgmtPath, Nothing)
        If (enumOptions Is Nothing) Then
            enumOptions = New EnumerationOptions
            ' Default options ask WMI to make every returned object locatable, so each wrapped
            ' result carries a path that later Put, Delete and method calls can use.
            enumOptions.EnsureLocatable = True
        End If
        ' Enumerates all instances of the class; the collection wraps each raw object in a
        ' BcdStore only when it is read.
        Return New BcdStoreCollection(ClsObj.GetInstances(enumOptions))
    End Function

    Public Shared Function GetInstances(ByVal mgmtScope As ManagementScope, ByVal condition As String) As BcdStoreCollection
        Return GetInstances(mgmtScope, condition, Nothing)
    End Function
    Public Shared Function GetInstances(ByVal mgmtScope As ManagementScope, ByVal selectedProperties() As String) As BcdStoreCollection
        Return GetInstances(mgmtScope, Nothing, selectedProperties)
    End Function

    Public Shared Function GetInstances(ByVal mgmtScope As ManagementScope, ByVal condition As String, ByVal selectedProperties() As String) As BcdStoreCollection
        If (mgmtScope Is Nothing) Then
            If (statMgmtScope Is Nothing) Then
                mgmtScope = New ManagementScope
                mgmtScope.Path.NamespacePath = "root\WMI"
            Else
                mgmtScope = statMgmtScope
            End If
        End If
        ' SelectQuery builds a WQL select over BcdStore with the optional where condition and
        ' property list; Nothing for either means no filter or all properties.
        Dim ObjectSearcher As New ManagementObjectSearcher(mgmtScope, New SelectQuery("BcdStore", condition, selectedProperties))
        Dim enumOptions As New EnumerationOptions
        ' These options are always replaced here, unlike the class-enumeration overload, which
        ' accepts caller options.
        enumOptions.EnsureLocatable = True
        ObjectSearcher.Options = enumOptions
        Return New BcdStoreCollection(ObjectSearcher.Get)
    End Function

    <Browsable(True)> _
    Public Shared Function CreateInstance() As BcdStore
        Dim mgmtScope As ManagementScope = Nothing
        ' Uses StaticScope when set, otherwise a fresh scope pointing at root\WMI, matching the
        ' fallback in GetInstances.
        If (statMgmtScope Is Nothing) Then
            mgmtScope = New ManagementScope
            mgmtScope.Path.NamespacePath = CreatedWmiNamespace
        Else
            mgmtScope = statMgmtScope
        End If
        Dim mgmtPath As New ManagementPath(CreatedClassName)
        Dim ClsObj As New ManagementClass(mgmtScope, mgmtPath, Nothing)
        ' The blank instance exists only on the client until CommitObject writes it; its FilePath
        ' key must be set through LateBoundObject, since FilePath here is read-only.
        Return New BcdStore(ClsObj.CreateInstance())
    End Function

    <Browsable(True)> _
    Public Sub Delete()
        ' Removes the bound instance from WMI.
        PrivateLateBoundObject.Delete()
    End Sub

    ''' <summary>
    ''' Invokes the WMI CopyObject method on this store. The copied object comes back through the
    ''' ByRef argument, and the method's ReturnValue becomes the Boolean result.
    ''' </summary>
    Public Function CopyObject(ByVal Flags As UInt32, ByVal SourceId As String, ByVal SourceStoreFile As String, ByRef [Object] As System.Management.ManagementBaseObject) As Boolean
        If Not (isEmbedded) Then
            Dim inParams As System.Management.ManagementBaseObject = Nothing
            ' GetMethodParameters returns an input object shaped for the named method; each
            ' argument is then set by name before the call.
            inParams = PrivateLateBoundObject.GetMethodParameters("CopyObject")
            inParams("Flags") = Flags
            inParams("SourceId") = SourceId
            inParams("SourceStoreFile") = SourceStoreFile

            Dim outParams As System.Management.ManagementBaseObject = PrivateLateBoundObject.InvokeMethod("CopyObject", inParams, Nothing)
            ' The output parameters arrive as one object; the copied object and the success flag
            ' are read from its named properties.
            [Object] = CType(outParams.Properties("Object").Value, System.Management.ManagementBaseObject)
            Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
        Else
            ' Embedded wrappers cannot invoke methods, so the output is cleared and False is
            ' returned without any WMI traffic.
            [Object] = Nothing
            Return System.Convert.ToBoolean(0)
        End If
    End Function

    ''' <summary>
    ''' Same invoke pattern as CopyObject, but for CopyObjects; it returns only the success flag.
    ''' </summary>
    Public Function CopyObjects(ByVal Flags As UInt32, ByVal SourceStoreFile As String, ByVal Type As UInt32) As Boolean
        If Not (isEmbedded) Then
            Dim inParams As System.Management.ManagementBaseObject = Nothing
            inParams = PrivateLateBoundObject.GetMethodParameters("CopyObjects")
            inParams("Flags") = Flags
            inParams("SourceStoreFile") = SourceStoreFile
            inParams("Type") = Type

            Dim outParams As System.Management.ManagementBaseObject = PrivateLateBoundObject.InvokeMethod("CopyObjects", inParams, Nothing)
            Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
        Else
            Return System.Convert.ToBoolean(0)
        End If
    End Function

    ''' <summary>
    ''' Creates an object with the given Id and Type inside this store and returns it through the
    ''' ByRef argument. Embedded wrappers get Nothing and False.
    ''' </summary>
    Public Function CreateObject(ByVal Id As String, ByVal Type As UInt32, ByRef [Object] As System.Management.ManagementBaseObject) As Boolean
        If Not (isEmbedded) Then
            Dim inParams As System.Management.ManagementBaseObject = Nothing
            inParams = PrivateLateBoundObject.GetMethodParameters("CreateObject")
            inParams("Id") = Id
            inParams("Type") = Type

            Dim outParams As System.Management.ManagementBaseObject = PrivateLateBoundObject.InvokeMethod("CreateObject", inParams, Nothing)
            [Object] = CType(outParams.Properties("Object").Value, System.Management.ManagementBaseObject)
            Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
        Else
            [Object] = Nothing
            Return System.Convert.ToBoolean(0)
        End If
    End Function

    ''' <summary>
    ''' Shared method that invokes CreateStore on the class itself rather than on an instance, so it
    ''' needs no bound store.
    ''' </summary>
    Public Shared Function CreateStore(ByVal File As String, ByRef Store As System.Management.ManagementBaseObject) As Boolean
        Dim isLocal As Boolean = True

        If (isLocal = True) Then
            Dim ClsObj As ManagementClass
            Dim inParams As System.Management.ManagementBaseObject = Nothing

            Dim mgmtPath As New ManagementPath(CreatedClassName)
            ' Bound to StaticScope exactly as stored, with no fallback scope; the same holds for
            ' every other shared WMI method below.
            ClsObj = New ManagementClass(statMgmtScope, mgmtPath, Nothing)

            inParams = ClsObj.GetMethodParameters("CreateStore")
            inParams("File") = File

            Dim outParams As System.Management.ManagementBaseObject = ClsObj.InvokeMethod("CreateStore", inParams, Nothing)
            ' The new store comes back as a base object. Wrapping it through
            ' New(ManagementBaseObject) marks the wrapper embedded, so its instance methods then
            ' return False without calling WMI.
            Store = CType(outParams.Properties("Store").Value, System.Management.ManagementBaseObject)
            Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
        Else
            Store = Nothing
            Return System.Convert.ToBoolean(0)
        End If
    End Function

    ''' <summary>
    ''' Invokes DeleteObject on this store with the given Id and returns the method's ReturnValue as
    ''' the Boolean result.
    ''' </summary>
    Public Function DeleteObject(ByVal Id As String) As Boolean
        If Not (isEmbedded) Then
            Dim inParams As System.Management.ManagementBaseObject = Nothing
            inParams = PrivateLateBoundObject.GetMethodParameters("DeleteObject")
            inParams("Id") = Id

            Dim outParams As System.Management.ManagementBaseObject = PrivateLateBoundObject.InvokeMethod("DeleteObject", inParams, Nothing)
            Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
        Else
            Return System.Convert.ToBoolean(0)
        End If
    End Function

    ''' <summary>
    ''' Class-level call that takes no input; Nothing is passed as the input parameters.
    ''' </summary>
    Public Shared Function DeleteSystemStore() As Boolean
        Dim isLocal As Boolean = True

        If (isLocal = True) Then
            Dim ClsObj As ManagementClass
            Dim inParams As System.Management.ManagementBaseObject = Nothing

            Dim mgmtPath As New ManagementPath(CreatedClassName)
            ClsObj = New ManagementClass(statMgmtScope, mgmtPath, Nothing)

            Dim outParams As System.Management.ManagementBaseObject = ClsObj.InvokeMethod("DeleteSystemStore", inParams, Nothing)
            Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
        Else
            Return System.Convert.ToBoolean(0)
        End If
    End Function

    ''' <summary>
    ''' Invokes EnumerateObjects on this store for the given Type and returns the matching objects
    ''' through the ByRef array.
    ''' </summary>
    Public Function EnumerateObjects(ByVal Type As UInt32, ByRef Objects() As System.Management.ManagementBaseObject) As Boolean
        If Not (isEmbedded) Then
            Dim inParams As System.Management.ManagementBaseObject = Nothing
            inParams = PrivateLateBoundObject.GetMethodParameters("EnumerateObjects")
            inParams("Type") = Type

            Dim outParams As System.Management.ManagementBaseObject = PrivateLateBoundObject.InvokeMethod("EnumerateObjects", inParams, Nothing)
            ' The output value is cast directly to an array of base objects, so a value of another
            ' shape raises a cast exception here.
            Objects = CType(outParams.Properties("Objects").Value, System.Management.ManagementBaseObject())
            Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
        Else
            Objects = Nothing
            Return System.Convert.ToBoolean(0)
        End If
    End Function

    ''' <summary>
    ''' Class-level call that passes only the file name to ExportStore; success is the method's
    ''' ReturnValue.
    ''' </summary>
    Public Shared Function ExportStore(ByVal File As String) As Boolean
        Dim isLocal As Boolean = True

        If (isLocal = True) Then
            Dim ClsObj As ManagementClass
            Dim inParams As System.Management.ManagementBaseObject = Nothing

            Dim mgmtPath As New ManagementPath(CreatedClassName)
            ClsObj = New ManagementClass(statMgmtScope, mgmtPath, Nothing)

            inParams = ClsObj.GetMethodParameters("ExportStore")
            inParams("File") = File

            Dim outParams As System.Management.ManagementBaseObject = ClsObj.InvokeMethod("ExportStore", inParams, Nothing)
            Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
        Else
            Return System.Convert.ToBoolean(0)
        End If
    End Function

    ''' <summary>
    ''' Takes no input parameters; the disk string is read from the Disk output property.
    ''' </summary>
    Public Shared Function GetSystemDisk(ByRef Disk As String) As Boolean
        Dim isLocal As Boolean = True

        If (isLocal = True) Then
            Dim ClsObj As ManagementClass
            Dim inParams As System.Management.ManagementBaseObject = Nothing

            Dim mgmtPath As New ManagementPath(CreatedClassName)
            ClsObj = New ManagementClass(statMgmtScope, mgmtPath, Nothing)

            Dim outParams As System.Management.ManagementBaseObject = ClsObj.InvokeMethod("GetSystemDisk", inParams, Nothing)
            ' Convert.ToString turns a null output value into an empty string, so Disk is never
            ' Nothing after this branch runs.
            Disk = System.Convert.ToString(outParams.Properties("Disk").Value)
            Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
        Else
            Disk = Nothing
            Return System.Convert.ToBoolean(0)
        End If
    End Function

    ''' <summary>
    ''' Same pattern as GetSystemDisk, reading the Partition output property; a null value also
    ''' becomes an empty string.
    ''' </summary>
    Public Shared Function GetSystemPartition(ByRef Partition As String) As Boolean
        Dim isLocal As Boolean = True

        If (isLocal = True) Then
            Dim ClsObj As ManagementClass
            Dim inParams As System.Management.ManagementBaseObject = Nothing

            Dim mgmtPath As New ManagementPath(CreatedClassName)
            ClsObj = New ManagementClass(statMgmtScope, mgmtPath, Nothing)

            Dim outParams As System.Management.ManagementBaseObject = ClsObj.InvokeMethod("GetSystemPartition", inParams, Nothing)
            Partition = System.Convert.ToString(outParams.Properties("Partition").Value)
            Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
        Else
            Partition = Nothing
            Return System.Convert.ToBoolean(0)
        End If
    End Function

    ''' <summary>
    ''' Class-level call that passes only the file name to ImportStore.
    ''' </summary>
    Public Shared Function ImportStore(ByVal File As String) As Boolean
        Dim isLocal As Boolean = True

        If (isLocal = True) Then
            Dim ClsObj As ManagementClass
            Dim inParams As System.Management.ManagementBaseObject = Nothing

            Dim mgmtPath As New ManagementPath(CreatedClassName)
            ClsObj = New ManagementClass(statMgmtScope, mgmtPath, Nothing)

            inParams = ClsObj.GetMethodParameters("ImportStore")
            inParams("File") = File

            Dim outParams As System.Management.ManagementBaseObject = ClsObj.InvokeMethod("ImportStore", inParams, Nothing)
            Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
        Else
            Return System.Convert.ToBoolean(0)
        End If
    End Function

    ''' <summary>
    ''' Same as ImportStore but also passes the caller's Flags value unchanged.
    ''' </summary>
    Public Shared Function ImportStoreWithFlags(ByVal File As String, ByVal Flags As UInt32) As Boolean
        Dim isLocal As Boolean = True

        If (isLocal = True) Then
            Dim ClsObj As ManagementClass
            Dim inParams As System.Management.ManagementBaseObject = Nothing

            Dim mgmtPath As New ManagementPath(CreatedClassName)
            ClsObj = New ManagementClass(statMgmtScope, mgmtPath, Nothing)

            inParams = ClsObj.GetMethodParameters("ImportStoreWithFlags")
            inParams("File") = File
            inParams("Flags") = Flags

            Dim outParams As System.Management.ManagementBaseObject = ClsObj.InvokeMethod("ImportStoreWithFlags", inParams, Nothing)
            Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
        Else
            Return System.Convert.ToBoolean(0)
        End If
    End Function

    ''' <summary>
    ''' Opens an object in this store by Id and returns it through the ByRef argument. Embedded
    ''' wrappers get Nothing and False.
    ''' </summary>
    Public Function OpenObject(ByVal Id As String, ByRef [Object] As System.Management.ManagementBaseObject) As Boolean
        If Not (isEmbedded) Then
            Dim inParams As System.Management.ManagementBaseObject = Nothing
            inParams = PrivateLateBoundObject.GetMethodParameters("OpenObject")
            inParams("Id") = Id

            Dim outParams As System.Management.ManagementBaseObject = PrivateLateBoundObject.InvokeMethod("OpenObject", inParams, Nothing)
            [Object] = CType(outParams.Properties("Object").Value, System.Management.ManagementBaseObject)
            Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
        Else
            [Object] = Nothing
            Return System.Convert.ToBoolean(0)
        End If
    End Function

    ''' <summary>
    ''' Class-level call that returns the opened store as a base object through the ByRef argument,
    ''' together with the success flag.
    ''' </summary>
    Public Shared Function OpenStore(ByVal File As String, ByRef Store As System.Management.ManagementBaseObject) As Boolean
        Dim isLocal As Boolean = True

        If (isLocal = True) Then
            Dim ClsObj As ManagementClass
            Dim inParams As System.Management.ManagementBaseObject = Nothing

            Dim mgmtPath As New ManagementPath(CreatedClassName)
            ClsObj = New ManagementClass(statMgmtScope, mgmtPath, Nothing)

            inParams = ClsObj.GetMethodParameters("OpenStore")
            inParams("File") = File

            Dim outParams As System.Management.ManagementBaseObject = ClsObj.InvokeMethod("OpenStore", inParams, Nothing)
            Store = CType(outParams.Properties("Store").Value, System.Management.ManagementBaseObject)
            Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
        Else
            Store = Nothing
            Return System.Convert.ToBoolean(0)
        End If
    End Function

    ''' <summary>
    ''' Class-level call that passes the partition string to SetSystemStoreDevice and returns its
    ''' success flag.
    ''' </summary>
    Public Shared Function SetSystemStoreDevice(ByVal Partition As String) As Boolean
        Dim isLocal As Boolean = True

        If (isLocal = True) Then
            Dim ClsObj As ManagementClass
            Dim inParams As System.Management.ManagementBaseObject = Nothing

            Dim mgmtPath As New ManagementPath(CreatedClassName)
            ClsObj = New ManagementClass(statMgmtScope, mgmtPath, Nothing)

            inParams = ClsObj.GetMethodParameters("SetSystemStoreDevice")
            inParams("Partition") = Partition

            Dim outParams As System.Management.ManagementBaseObject = ClsObj.InvokeMethod("SetSystemStoreDevice", inParams, Nothing)
            Return System.Convert.ToBoolean(outParams.Properties("ReturnValue").Value)
        Else
            Return System.Convert.ToBoolean(0)
        End If
    End Function

    ''' <summary>
    ''' Read-only ICollection view over a WMI result set that exposes each element as a BcdStore
    ''' instead of a raw ManagementObject.
    ''' </summary>
    Public Class BcdStoreCollection
        Implements ICollection

        Private privColObj As ManagementObjectCollection

        Public Sub New(ByVal objCollection As ManagementObjectCollection)
            privColObj = objCollection
        End Sub

        Public Overridable ReadOnly Property Count() As Integer Implements ICollection.Count
            Get
                ' Delegates to the underlying collection, which may have to enumerate the results
                ' to count them.
                Return privColObj.Count
            End Get
        End Property

        Public Overridable ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
            Get
                Return privColObj.IsSynchronized
            End Get
        End Property

        Public Overridable ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
            Get
                ' Synchronization is on this wrapper object, not on the underlying WMI collection.
                Return Me
            End Get
        End Property

        Public Overridable Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements ICollection.CopyTo
            privColObj.CopyTo(array, index)
            ' The raw ManagementObjects are copied first, then each slot they fill is
            ' overwritten with a BcdStore wrapper around it. Callers therefore receive wrappers
            ' rather than raw objects.
            Dim i As Integer
            ' The loop covers exactly the Count slots just filled, starting at index; each must
            ' hold a ManagementObject, or the cast fails.
            For i = index To index + privColObj.Count - 1
                array.SetValue(New BcdStore(CType(array.GetValue(i), ManagementObject)), i)
            Next i
        End Sub

        Public Overridable Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            ' Enumeration goes through a wrapper so that For Each yields BcdStore objects.
            Return New BcdStoreEnumerator(privColObj.GetEnumerator)
        End Function

        ''' <summary>
        ''' Adapts the WMI enumerator, converting each element to a BcdStore as it is read.
        ''' </summary>
        Public Class BcdStoreEnumerator
            Implements IEnumerator

            Private privObjEnum As ManagementObjectCollection.ManagementObjectEnumerator

            Public Sub New(ByVal objEnum As ManagementObjectCollection.ManagementObjectEnumerator)
                privObjEnum = objEnum
            End Sub

            Public Overridable ReadOnly Property Current() As Object Implements IEnumerator.Current
                Get
                    ' A new wrapper is built on every read of Current, so two reads at the same
                    ' position return different BcdStore objects around the same WMI object.
                    Return New BcdStore(CType(privObjEnum.Current, ManagementObject))
                End Get
            End Property

            Public Overridable Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                ' Movement and reset are passed straight through, so the position always matches
                ' the underlying WMI enumerator.
                Return privObjEnum.MoveNext
            End Function

            Public Overridable Sub Reset() Implements IEnumerator.Reset
                privObjEnum.Reset()
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' TypeConverter that forwards every operation to the default converter of a given base type,
    ''' changing only ConvertTo for values that should not be serialized.
    ''' </summary>
    Public Class WMIValueTypeConverter
        Inherits TypeConverter

        Dim baseConverter As System.ComponentModel.TypeConverter
        Dim baseType As System.Type

        Public Sub New(ByVal inBaseType As System.Type)
            ' The base type's standard converter is looked up once and reused by every override
            ' below.
            baseConverter = System.ComponentModel.TypeDescriptor.GetConverter(inBaseType)
            baseType = inBaseType
        End Sub

        Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal srcType As System.Type) As Boolean
            Return baseConverter.CanConvertFrom(context, srcType)
        End Function

        Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
            Return baseConverter.CanConvertTo(context, destinationType)
        End Function

        Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            Return baseConverter.ConvertFrom(context, culture, value)
        End Function

        Public Overrides Function CreateInstance(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal dictionary As System.Collections.IDictionary) As Object
            Return baseConverter.CreateInstance(context, dictionary)
        End Function

        Public Overrides Function GetCreateInstanceSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return baseConverter.GetCreateInstanceSupported(context)
        End Function

        Public Overrides Function GetProperties(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal value As Object, ByVal attributeVar() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection
            Return baseConverter.GetProperties(context, value, attributeVar)
        End Function

        Public Overrides Function GetPropertiesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return baseConverter.GetPropertiesSupported(context)
        End Function

        Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            Return baseConverter.GetStandardValues(context)
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return baseConverter.GetStandardValuesExclusive(context)
        End Function

        Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return baseConverter.GetStandardValuesSupported(context)
        End Function

        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            ' Enum types take their own branch: a value already of the requested type is returned
            ' unchanged.
            If (baseType.BaseType Is GetType(System.Enum)) Then
                If (value IsNot Nothing AndAlso value.GetType() Is destinationType) Then
                    Return value
                End If
                ' A missing enum value whose property should not be serialized is shown as the
                ' marker text NULL_ENUM_VALUE instead of being converted.
                If ((value Is Nothing) _
                            AndAlso ((Not (context) Is Nothing) _
                            AndAlso (Not (context.PropertyDescriptor.ShouldSerializeValue(context.Instance)) _
                            = True))) Then
                    Return "NULL_ENUM_VALUE"
                End If
                Return baseConverter.ConvertTo(context, culture, value, destinationType)
            End If
            ' Boolean's base type is ValueType, so the second condition holds whenever the first
            ' does; a missing Boolean value that should not be serialized becomes an empty string.
            If ((baseType Is GetType(Boolean)) _
                        AndAlso (baseType.BaseType Is GetType(ValueType))) Then
                If ((value Is Nothing) _
                            AndAlso ((Not (context) Is Nothing) _
                            AndAlso (Not (context.PropertyDescriptor.ShouldSerializeValue(context.Instance)) _
                            = True))) Then
                    Return ""
                End If
                Return baseConverter.ConvertTo(context, culture, value, destinationType)
            End If
            ' For every other type, a property that should not be serialized shows as an empty
            ' string whatever its value; only when there is no context, or the value should be
            ' serialized, does the base converter run.
            If ((Not (context) Is Nothing) _
                            AndAlso (Not (context.PropertyDescriptor.ShouldSerializeValue(context.Instance)) _
                            = True)) Then
                Return ""
            End If
            Return baseConverter.ConvertTo(context, culture, value, destinationType)
        End Function

    End Class

    ''' <summary>
    ''' Read-only typed access to the standard WMI system properties. The converter attribute lets
    ''' property browsers expand it in place under SystemProperties.
    ''' </summary>
    <TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))> _
     Public Class ManagementSystemProperties
        Private PrivateLateBoundObject As System.Management.ManagementBaseObject

        Public Sub New(ByVal ManagedObject As System.Management.ManagementBaseObject)
            MyBase.New()
            ' Keeps a reference to the object it was built from; each getter reads the property
            ' live from that object.
            PrivateLateBoundObject = ManagedObject
        End Sub

        ''' <summary>
        ''' __GENUS distinguishes class objects from instances and is read as an Integer.
        ''' </summary>
        <Browsable(True)> _
        Public ReadOnly Property GENUS() As Integer
            Get
                Return CType(PrivateLateBoundObject("__GENUS"), Integer)
            End Get
        End Property

        <Browsable(True)> _
        Public ReadOnly Property [CLASS]() As String
            Get
                Return CType(PrivateLateBoundObject("__CLASS"), String)
            End Get
        End Property

        <Browsable(True)> _
        Public ReadOnly Property SUPERCLASS() As String
            Get
                Return CType(PrivateLateBoundObject("__SUPERCLASS"), String)
            End Get
        End Property

        <Browsable(True)> _
        Public ReadOnly Property DYNASTY() As String
            Get
                Return CType(PrivateLateBoundObject("__DYNASTY"), String)
            End Get
        End Property

        ''' <summary>
        ''' __RELPATH is the key-based path without server and namespace, the same form
        ''' ConstructPath produces after the namespace.
        ''' </summary>
        <Browsable(True)> _
        Public ReadOnly Property RELPATH() As String
            Get
                Return CType(PrivateLateBoundObject("__RELPATH"), String)
            End Get
        End Property

        <Browsable(True)> _
        Public ReadOnly Property PROPERTY_COUNT() As Integer
            Get
                Return CType(PrivateLateBoundObject("__PROPERTY_COUNT"), Integer)
            End Get
        End Property

        ''' <summary>
        ''' The same ancestor list that CheckIfProperClass walks, here cast to a string array.
        ''' </summary>
        <Browsable(True)> _
        Public ReadOnly Property DERIVATION() As String()
            Get
                Return CType(PrivateLateBoundObject("__DERIVATION"), String())
            End Get
        End Property

        ''' <summary>
        ''' Server and namespace report where the object lives, which can differ from the fixed
        ''' OriginatingNamespace when a custom scope is used.
        ''' </summary>
        <Browsable(True)> _
        Public ReadOnly Property SERVER() As String
            Get
                Return CType(PrivateLateBoundObject("__SERVER"), String)
            End Get
        End Property

        <Browsable(True)> _
        Public ReadOnly Property [NAMESPACE]() As String
            Get
                Return CType(PrivateLateBoundObject("__NAMESPACE"), String)
            End Get
        End Property

        ''' <summary>
        ''' Full path including server and namespace.
        ''' </summary>
        <Browsable(True)> _
        Public ReadOnly Property PATH() As String
            Get
                Return CType(PrivateLateBoundObject("__PATH"), String)
            End Get
        End Property
    End Class
End Class
End Namespace
