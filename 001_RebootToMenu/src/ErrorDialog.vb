Imports System.Runtime.InteropServices

''' <summary>
''' Displays error information and offers for send error report
''' </summary>
Public Class ErrorDialog

    Public errstr As String
    Public err As Integer
    Public ex As Exception
    Private canclose As Boolean

    Private Sub ErrorDialog_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Every close is cancelled, including Alt+F4, until a button handler sets canclose.
        If canclose = False Then
            e.Cancel = True
            Return
        End If
    End Sub

    Private Sub ErrorDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' frm.Handle creates the window if needed, so this must run once the form exists; Load is
        ' the earliest safe point.
        SysMenuOptions.RemoveCloseButton(Me)
        Me.Icon = My.Resources.pelrador003favi
        Label1.Text = "Error: " + errstr + ControlChars.NewLine + "Code: " + CStr(err)
        ' Only code 900 offers a report. Callers using it must set ex, because DoWork reads ex and
        ' its members without a null check.
        If err = 900 Then
            btn_send.Visible = True
        Else : btn_send.Visible = False
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        canclose = True
        Me.Close()
    End Sub

    Private Sub btn_send_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_send.Click
        ' Both buttons are disabled because DoEvents below still handles clicks. A second send
        ' would call RunWorkerAsync while the worker is busy, and OK would close the dialog
        ' mid-report.
        btn_send.Enabled = False
        Button1.Enabled = False
        ProgressBar1.Visible = True
        btn_send.Text = "Please wait..."
        Report_Writer.RunWorkerAsync()
        ' DoEvents lets ProgressChanged and RunWorkerCompleted run on this thread, so the upload
        ' and the reply message finish before IsBusy is seen as false and the dialog closes.
        Do While Report_Writer.IsBusy
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        ' Ignore tells the caller that this dialog was closed through the report path rather than
        ' OK. canclose comes first: Mono closes a modal dialog as soon as its DialogResult is set,
        ' and a refused close there resets it.
        canclose = True
        DialogResult = Windows.Forms.DialogResult.Ignore
        Me.Close()
    End Sub

    Private Sub Report_Writer_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Report_Writer.DoWork
        ' Progress goes 10, 30 and then 100 once all modules are listed.
        Report_Writer.ReportProgress(10)
        Dim tm As DateTime = DateTime.Now

        Dim prestr As String = String.Empty
        If Not IsNothing(ex.InnerException) Then
            prestr += "error report: " + ControlChars.NewLine + tm.ToString + ControlChars.NewLine + ex.Message + ControlChars.NewLine + ControlChars.NewLine + ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + ex.Source + ControlChars.NewLine + "============" + _
            ControlChars.NewLine + ex.InnerException.Message + ControlChars.NewLine + ControlChars.NewLine + ex.InnerException.StackTrace + ControlChars.NewLine + ControlChars.NewLine + ex.InnerException.Source

        Else
            prestr += "error reprot: " + ControlChars.NewLine + tm.ToString + ControlChars.NewLine + ex.Message + ControlChars.NewLine + ControlChars.NewLine + ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + ex.Source
        End If
        Report_Writer.ReportProgress(30)
        prestr += ControlChars.NewLine + My.Computer.Info.OSFullName + ":" + My.Computer.Info.OSPlatform + ":" + My.Computer.Info.OSVersion + " : " + My.Application.Info.Version.ToString + ControlChars.NewLine + Application.StartupPath + ControlChars.NewLine + ControlChars.NewLine + "====== Loaded Images ======" + ControlChars.NewLine
        Dim prc As Process = Process.GetCurrentProcess
        For Each pm As ProcessModule In prc.Modules
            prestr += pm.ModuleName + ControlChars.NewLine + pm.FileVersionInfo.ToString + ControlChars.NewLine & pm.EntryPointAddress.ToInt64 & ControlChars.NewLine + pm.FileName + ControlChars.NewLine + "--- --- --- === --- --- ---" + ControlChars.NewLine
            ' Each loaded module adds 50 ms, so 40 modules add about two seconds.
            Threading.Thread.Sleep(50)
        Next
        Report_Writer.ReportProgress(100)
        e.Result = prestr
    End Sub

    Private Sub Report_Writer_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles Report_Writer.ProgressChanged
        ' The bar keeps its default Maximum of 100, and a larger Value would throw.
        If e.ProgressPercentage <= 100 Then
            ProgressBar1.Value = e.ProgressPercentage
        End If
    End Sub

    ''' <summary>
    ''' Reading e.Result rethrows any exception raised in DoWork. That error, and any upload
    ''' failure, is shown as an error message, and the dialog still closes.
    ''' </summary>
    Private Sub Report_Writer_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Report_Writer.RunWorkerCompleted
        Try
            Dim url As String = "http://reports.example/ErrorReports/ReportUploader.php?program=RebootTo"
            Using wc As New System.Net.WebClient
                ' NoCacheNoStore makes every send reach the server and keeps the reply out of the
                ' cache.
                Dim policy As New System.Net.Cache.RequestCachePolicy(Net.Cache.RequestCacheLevel.NoCacheNoStore)
                wc.CachePolicy = policy
                Dim nv As New Specialized.NameValueCollection
                ' The whole report goes in one POST form field named "report".
                nv.Add("report", CType(e.Result, String))
                Dim byterec As Byte() = wc.UploadValues(url, "POST", nv)
                Dim recstr As String = System.Text.Encoding.UTF8.GetString(byterec)
                ' Any reply containing "unknown", in any letter case, is shown as an error instead
                ' of information.
                If recstr.ToLower.Contains("unknown") Then
                    MsgBox(recstr, MsgBoxStyle.Critical, Text)
                Else : MsgBox(recstr, MsgBoxStyle.Information, Text)
                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, Text)
        End Try
    End Sub


End Class


''' <summary>
''' Removes the close option from a form's system menu
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class SysMenuOptions

    'Create Struct to hold Menu Item Informaiton
    Public Structure MENUITEMINFO
        Public cbSize As Integer
        Public fMask As Integer
        Public fType As Integer
        Public fState As Integer
        Public wID As Integer
        Public hSubMenu As IntPtr
        Public hbmpChecked As IntPtr
        Public hbmpUnchecked As IntPtr
        Public dwItemData As IntPtr
        Public dwTypeData As String
        Public cch As Integer
        Public hbmpItem As IntPtr
    End Structure

    'Menu State Enumeration - When Creating New Items
    <Flags()> _
    Public Enum MenuFlags As Integer
        MF_BYPOSITION = &H400
        MF_GRAYED = &H1
        SC_CLOSE = &HF060
        MF_REMOVE = &H1000
        MF_SEPARATOR = &H800
        MF_STRING = &H0
    End Enum

    'Windows API functions to assist in hiding menu item
    <DllImport("user32.dll", EntryPoint:="GetSystemMenu")> _
    Private Shared Function GetSystemMenu(ByVal hWnd As IntPtr, ByVal bRevert As Boolean) As IntPtr
    End Function
    <DllImport("user32.dll", EntryPoint:="GetMenuItemCount")> _
    Private Shared Function GetMenuItemCount(ByVal hMenu As IntPtr) As Integer
    End Function
    <DllImport("user32.dll", EntryPoint:="DrawMenuBar")> _
    Private Shared Function DrawMenuBar(ByVal hWnd As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll", EntryPoint:="RemoveMenu")> _
    Private Shared Function RemoveMenu(ByVal hMenu As IntPtr, ByVal uPosition As UInteger, ByVal uFlags As UInteger) As Boolean
    End Function
    <DllImport("user32.dll", EntryPoint:="EnableMenuItem", CallingConvention:=CallingConvention.Cdecl)> _
    Private Shared Function EnableMenuItem(ByVal hMenu As IntPtr, ByVal wIDEnableItem As UInteger, ByVal wEnable As UInteger) As IntPtr
    End Function
    Private Declare Auto Function InsertMenuItem Lib "user32.dll" (ByVal hMenu As IntPtr, ByVal uItem As Integer, ByVal fByPosition As Boolean, ByRef lpmii As MENUITEMINFO) As Boolean
    <DllImport("user32.dll", EntryPoint:="SendMessage")> _
    Private Shared Function SendMessage(ByVal hWnd As HandleRef, ByVal Msg As UInt32, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    'Method used to disable the X button
    Public Shared Sub RemoveCloseButton(ByVal frm As Form)

        ' Declare local variable for handle of form's system menu
        Dim lngSystemMenu As IntPtr

        ' Get handle of form's system menu
        lngSystemMenu = GetSystemMenu(frm.Handle, False)

        ' Was a valid handle returned?
        If lngSystemMenu <> IntPtr.Zero Then

            ' Declare variable for number of menu items
            Dim intMenuItemCount As Integer

            ' Get number of items in system menu
            intMenuItemCount = GetMenuItemCount(lngSystemMenu)

            ' Were any menu items returned?
            If intMenuItemCount > 0 Then

                ' Remove Close option and seperator from system menu
                RemoveMenu(lngSystemMenu, CType(intMenuItemCount - 1, UInteger), MenuFlags.MF_REMOVE Or MenuFlags.MF_BYPOSITION)
                ' This removes the last two entries by position, the Close item and the separator
                ' above it, so it relies on the standard system menu order.
                RemoveMenu(lngSystemMenu, CType(intMenuItemCount - 2, UInteger), MenuFlags.MF_REMOVE Or MenuFlags.MF_BYPOSITION)

                ' Redraw menu bar so changes are shown 
                DrawMenuBar(frm.Handle)

            End If

        End If

    End Sub

End Class
