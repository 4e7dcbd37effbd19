' Defines the application's own exception type, deriving from SystemException, with the usual
' message and inner-exception constructors plus the serialization constructor that Serializable
' types need.
Option Compare Text
Option Explicit On
Option Strict On

Imports System
Imports System.Runtime.Serialization

<Serializable()> _
Public Class wsException
    Inherits SystemException

    ''' <summary>
    ''' Supplies a fixed default message when none is given.
    ''' </summary>
    Public Sub New()
        MyBase.New("WebStatus Exception.")
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal ex As Exception)
        MyBase.New(message, ex)
    End Sub

    Protected Sub New(ByVal serInfo As SerializationInfo, _
        ByVal streamContext As StreamingContext)
        MyBase.New(serInfo, streamContext)
    End Sub
End Class
