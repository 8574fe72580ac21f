' Defines a control whose view-state loading throws an exception instead of restoring saved state.
Option Strict On
Option Explicit On 

Imports System
Imports System.Web.UI

Public Class Simple
    Inherits Control
    Implements INamingContainer
    Protected Overrides Sub LoadViewState(ByVal savedState as Object)
        Throw New Exception("called 2")
    End Sub
End Class
