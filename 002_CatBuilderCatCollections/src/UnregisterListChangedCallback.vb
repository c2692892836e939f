' Delegate a weak list-changed wrapper calls with its own ListChangedEventHandler once its
' subscriber is gone.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.ComponentModel

Public Delegate Sub UnregisterListChangedCallback(ByVal eventHandler As ListChangedEventHandler)
