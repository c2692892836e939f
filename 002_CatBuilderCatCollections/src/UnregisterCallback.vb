' Delegate a weak wrapper calls with its own EventHandler(Of E) once its subscriber is gone.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Windows


Public Delegate Sub UnregisterCallback(Of E As EventArgs)(ByVal eventHandler As EventHandler(Of E))
