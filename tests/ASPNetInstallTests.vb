Imports System.Configuration.Install
Imports System.IO
Imports System.Xml
Imports Xunit

' Each test runs ASPNetInstall as a setup does, on its own copy of the metabase of a new IIS.
Public Class ASPNetInstallTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own temporary file.
    ''' </summary>
    Private ReadOnly strMetabase As String = Path.GetTempFileName()

    Public Sub New()
        File.Copy("metabase.xml", strMetabase, True)
        ' DirectoryEntry loads and saves the file this variable names, and the variable is shared
        ' by the whole process.
        Environment.SetEnvironmentVariable("IIS_METABASE", strMetabase)
    End Sub

    ''' <summary>
    ''' The parameter Path selects Install and any other parameter selects Uninstall; a Nothing
    ''' value leaves the parameter unset.
    ''' </summary>
    Private Shared Sub Run(ByVal strParam As String, ByVal strValue As String)
        Dim objInstaller As New ASPNETJumpstart.ASPNetInstall()
        objInstaller.Context = New InstallContext()
        If strValue IsNot Nothing Then objInstaller.Context.Parameters(strParam) = strValue
        If strParam = "Path" Then
            objInstaller.Install(New Hashtable())
        Else
            objInstaller.Uninstall(New Hashtable())
        End If
    End Sub

    Private Function Jumpstart() As XmlElement
        Dim objDoc As New XmlDocument()
        ' The file is read again on each call, so it shows what the installer last saved; Nothing
        ' means no Jumpstart key under Root.
        objDoc.Load(strMetabase)
        Return objDoc.SelectSingleNode("//Key[@Name='Root']/Key[@Name='Jumpstart']")
    End Function

    <Fact> Public Sub InstallCreatesJumpstartAsAnApplicationWithItsSubDirectories()
        Run("Path", "/srv/jumpstart")

        Dim objDir As XmlElement = Jumpstart()
        Assert.Equal("/srv/jumpstart", objDir.GetAttribute("Path"))
        Assert.Equal("Jumpstart", objDir.GetAttribute("AppFriendlyName"))
        Assert.Equal("Main.aspx,Default.aspx,Default.asp,Index.asp", objDir.GetAttribute("DefaultDoc"))
        Assert.Equal("True", objDir.GetAttribute("EnableDefaultDoc"))
        Assert.Equal("2", objDir.GetAttribute("AppIsolated"))
        ' AppCreate joins the names of the Jumpstart key and each key above it.
        Assert.Equal("/LM/W3SVC/1/Root/Jumpstart", objDir.GetAttribute("AppRoot"))
        ' Sequences are compared in order, so the subdirectory keys must appear in this order.
        Assert.Equal({"AsyncConsumer", "Debugger", "ErrorHandling", "FrameworkClasses", "InternetBasics", "MiscWebControls", "Northwind-Completed", "StateMgmt", "VBLanguage"},
                     objDir.SelectNodes("Key/@Name").Cast(Of XmlNode)().Select(Function(n) n.Value))
    End Sub

    <Fact> Public Sub InstallFailsWithoutPath()
        Assert.ThrowsAny(Of Exception)(Sub() Run("Path", Nothing))
        Assert.Null(Jumpstart())
    End Sub

    <Fact> Public Sub InstallFailsWithTheOneMessageWhereIISIsMissingOrJumpstartExists()
        Run("Path", "/srv/jumpstart")
        Dim strExists As String = Assert.ThrowsAny(Of Exception)(Sub() Run("Path", "/srv/other")).Message

        ' Once the file is missing, loading the metabase fails, and the installer must report this
        ' with the same message as an existing Jumpstart.
        Environment.SetEnvironmentVariable("IIS_METABASE", strMetabase & ".missing")
        Assert.Equal(strExists, Assert.ThrowsAny(Of Exception)(Sub() Run("Path", "/srv/jumpstart")).Message)
    End Sub

    <Fact> Public Sub UninstallDeletesJumpstartForYesInAnyCaseOnly()
        Run("Path", "/srv/jumpstart")
        Run("Uninstall", Nothing)
        Run("Uninstall", "no")
        Assert.NotNull(Jumpstart())

        ' A missing value or "no" keeps Jumpstart, while "YeS" shows that the check ignores case.
        Run("Uninstall", "YeS")
        Assert.Null(Jumpstart())
    End Sub
End Class
