Imports ZalroNex
Imports System.Management

Public Class Firewall
End Class
