' Pairs a process item with an allowed flag, false by default.
Option Compare Text

Imports System.ServiceModel

Public Class Container
    Public processInfo As ProcessItem
    Public allowed As Boolean = False
End Class
