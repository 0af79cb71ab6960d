'********************************************************************************
' Stand-in for the VAN center's password issuer SDNVANCom.dll, outside code that can't be had
' here. It lets the program run against the local SFTP center (stubs/setup.sh): the password is
' the user ID followed by the sub code, which is the password that center gives its account.
'********************************************************************************
Public Class SDNVANCom

    Public Function PWDGet(ByVal asUsrID As String, ByVal asSubCD As String) As String
        Return asUsrID & asSubCD
    End Function

End Class
