Option Strict On
Option Explicit On 
Imports Microsoft.UpdateServices.Administration
''' <summary>
''' Pairs computers read from the directory with the target group they join.
''' </summary>
Public Class TargetGroupMembers
    Public Computers As New ListView 'ListView of AD retrived Computers
    Public TargetGroup As IComputerTargetGroup 'Group Retrieved From Server

End Class
