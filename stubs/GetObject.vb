' Stand-in for COM's GetObject, which asks the running-object table for SAP GUI. There is no COM
' here, so GetObject("SAPGUI") gives the stand-in SAP GUI of SAPFEWSELib.vb for the screen file
' that the environment variable SAPGUI_SCREEN names. With no such file SAP Logon isn't running,
' and the call goes on to Visual Basic's own GetObject, which throws as it does then.
Public Module RunningObjectTable

    Public Function GetObject(PathName As String) As Object
        Dim screen As String = Environment.GetEnvironmentVariable("SAPGUI_SCREEN")
        If PathName = "SAPGUI" AndAlso screen <> "" AndAlso IO.File.Exists(screen) Then
            Return New SAPFEWSELib.SapGuiObject(screen)
        End If
        Return Microsoft.VisualBasic.Interaction.GetObject(PathName)
    End Function

End Module
