' Creates IIS virtual directories during setup through the ADSI provider in
' System.DirectoryServices; RunInstaller makes the setup framework call it. Install passes the
' "Path" context parameter to CreateVDirs. CreateVDirs first builds the Jumpstart application
' under the first web site's root, then nine child applications beneath it. Uninstall removes
' Jumpstart only when the "Uninstall" parameter is "yes".
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO
Imports System.DirectoryServices

<RunInstaller(True)> Public Class ASPNetInstall
    Inherits Installer

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    'Installer overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    ''' <summary>
    ''' Empty, because the installer framework drives this class rather than running it as a
    ''' program.
    ''' </summary>
    <STAThread()> Public Shared Sub Main()

    End Sub

    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        MyBase.Install(stateSaver)

        ' A missing Path parameter makes ToString throw, so the install fails before any directory
        ' is created.
        CreateVDirs(Me.Context.Parameters("Path").ToString)
    End Sub

    Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
        MyBase.Uninstall(savedState)
        ' Every failure, including a missing parameter or an absent Jumpstart entry, is swallowed,
        ' so uninstall always continues.
        Try
            Dim strParam As String
            Dim objRootDir As DirectoryEntry

            strParam = Me.Context.Parameters("Uninstall").ToString

            ' ToLower makes the check case-insensitive, so "YES" also deletes.
            If strParam.ToLower() = "yes" Then
                objRootDir = New DirectoryEntry("IIS://localhost/w3svc/1/root")

                ' Only Jumpstart is named; its child applications sit beneath it in the metabase.
                objRootDir.Invoke("Delete", "IISWebVirtualDir", "Jumpstart")
                objRootDir.Dispose()
            End If
        Catch ex As Exception
            'do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Order matters, because CreateSubDir binds to root/Jumpstart, which must already exist.
    ''' </summary>
    Private Sub CreateVDirs(ByVal strPath As String)
        CreateJumpstart(strPath)

        CreateSubDir("AsyncConsumer")
        CreateSubDir("Debugger")
        CreateSubDir("ErrorHandling")
        CreateSubDir("FrameworkClasses")
        CreateSubDir("InternetBasics")
        CreateSubDir("MiscWebControls")
        CreateSubDir("Northwind-Completed")
        CreateSubDir("StateMgmt")
        CreateSubDir("VBLanguage")
    End Sub

    Private Sub CreateJumpstart(ByVal strPath As String)
        Dim objRootDir As DirectoryEntry
        Dim objChildren As DirectoryEntries
        Dim objNewDir As DirectoryEntry

        Try
            objRootDir = New DirectoryEntry("IIS://localhost/W3SVC/1/Root")

            objChildren = objRootDir.Children

            ' The new entry takes the root's schema class, so it is the same kind of object as the
            ' root.
            objNewDir = objChildren.Add("Jumpstart", objRootDir.SchemaClassName)

            ' Committing here makes the entry exist before its properties are set and AppCreate is
            ' invoked.
            objNewDir.CommitChanges()

            With objNewDir
                .Properties("Path")(0) = strPath
                .Properties("AppIsolated")(0) = 2
                .Properties("EnableDefaultDoc")(0) = True
                .Properties("DefaultDoc")(0) = "Main.aspx,Default.aspx,Default.asp,Index.asp"
                .Properties("AppFriendlyName")(0) = "Jumpstart"

                ' AppCreate turns the directory into an IIS application.
                .Invoke("AppCreate", New Object() {False})

                .CommitChanges()
            End With
            objNewDir.Dispose()
            objRootDir.Dispose()
        Catch ex As Exception
            ' The original exception is replaced, so setup reports only this message.
            Throw New Exception("An error has been detected with the ASP.NET Developer's Jumpstart Installation. Either IIS does not exist on your machine, or you already have a ""Jumpstart"" virtual directory within your IIS. Please check and if you have a ""Jumpstart"" virtual directory, you will need to delete it prior to continuing with this installation.")
        End Try
    End Sub

    ''' <summary>
    ''' Failures here are not caught, so they propagate out of Install, and directories created
    ''' earlier stay in place.
    ''' </summary>
    Private Sub CreateSubDir(ByVal strName As String)
        Dim objRootDir As DirectoryEntry
        Dim objChildren As DirectoryEntries
        Dim objNewDir As DirectoryEntry

        objRootDir = New DirectoryEntry("IIS://localhost/w3svc/1/root/Jumpstart")

        objChildren = objRootDir.Children

        objNewDir = objChildren.Add(strName, objRootDir.SchemaClassName)

        objNewDir.CommitChanges()

        With objNewDir
            .Properties("AppIsolated")(0) = 2
            .Properties("AppFriendlyName")(0) = strName
            .Properties("EnableDefaultDoc")(0) = True
            .Properties("DefaultDoc")(0) = "Main.aspx,Default.aspx,Default.asp,Index.asp"

            .Invoke("AppCreate", New Object() {False})

            .CommitChanges()
        End With
        objNewDir.Dispose()
        objRootDir.Dispose()
    End Sub
End Class
