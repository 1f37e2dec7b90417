' Does a setup's part: each /Name=value argument becomes a Context parameter; /u uninstalls.
Imports System.Configuration.Install

Module Setup
    Function Main(ByVal args() As String) As Integer
        Dim objInstaller As New ASPNETJumpstart.ASPNetInstall()
        objInstaller.Context = New InstallContext()
        For Each strArg As String In args
            Dim i As Integer = strArg.IndexOf("=")
            ' Substring(1, i - 1) drops the first character, so /Path=C:\web sets parameter Path
            ' to C:\web; an argument with no = or with = first is skipped.
            If i > 0 Then objInstaller.Context.Parameters(strArg.Substring(1, i - 1)) = strArg.Substring(i + 1)
        Next
        Try
            ' Only an exact /u argument uninstalls, and any failure is printed to standard error
            ' and returns exit code 1.
            If args.Contains("/u") Then
                objInstaller.Uninstall(New Hashtable())
            Else
                objInstaller.Install(New Hashtable())
            End If
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
        Return 0
    End Function
End Module
