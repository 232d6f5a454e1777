' Enums for FTP transfer encoding and connection mode; both start at 1, so an unset zero value
' matches no member.
Imports System.Net.Sockets
Imports System.Text


Namespace FTPClient
Public Enum FTPFileTransferType
    ASCII = 1
    Binary = 2
End Enum

Public Enum FTPMode
    Passive = 1
    Active = 2
End Enum

End Namespace
