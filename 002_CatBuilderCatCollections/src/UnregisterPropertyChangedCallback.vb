' Delegate a weak property-changed wrapper calls with its own PropertyChangedEventHandler once its
' subscriber is gone.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.ComponentModel

Public Delegate Sub UnregisterPropertyChangedCallback(ByVal eventHandler As PropertyChangedEventHandler)
