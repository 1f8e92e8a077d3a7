' Watches a money unit's keylock switch and shows a KeylockWindow warning while the reported
' position differs from the mode the application expects. OperationMode and ManagementMode set the
' desired position. The first of these calls after start or Disable subscribes to the unit's
' KeylockStatus event. Every entry point ends in Check, which toggles the warning window through
' the shared WindowController.
Imports System.Windows.Threading
Imports SELNOTIA.DeviceManager
Imports SELNOTIA.AccountManager
Imports SELNOTIA.CashTransactionHelper

Public Class KeylockMonitor

    Private Shared Enabled As Boolean
    Private Shared LastState As KeylockState
    Private Shared DesiredState As KeylockState
    Private Shared WinCon As WindowController
    Private Shared MoneyUnit As MoneyUnit
    Private Shared WarningEnabled As Boolean

    Shared Sub New()
        WinCon = WindowController.GetInstance
    End Sub

    Shared Sub OperationMode()
        DesiredState = KeylockState.Operation
        If Not Enabled Then
            Enabled = True
            ' Seeding the last state with the desired one means no warning appears until the
            ' device reports a different position.
            LastState = DesiredState
            MoneyUnit = GetMoneyUnit()
            AddHandler MoneyUnit.KeylockStatus, AddressOf MoneyUnit_KeylockStatus
        End If
        Check()
    End Sub

    Shared Sub ManagementMode()
        DesiredState = KeylockState.Management
        If Not Enabled Then
            Enabled = True
            LastState = DesiredState
            MoneyUnit = GetMoneyUnit()
            AddHandler MoneyUnit.KeylockStatus, AddressOf MoneyUnit_KeylockStatus
        End If
        Check()
    End Sub

    Shared Sub Disable()
        If Enabled Then
            Enabled = False
            ' After unsubscribing, Check sees Enabled false and hides any warning still shown.
            RemoveHandler MoneyUnit.KeylockStatus, AddressOf MoneyUnit_KeylockStatus
        End If
        Check()
    End Sub

    ''' <summary>
    ''' Only records the reported position; Check decides whether the warning must change.
    ''' </summary>
    Private Shared Sub MoneyUnit_KeylockStatus(sender As Object, e As MoneyUnit.KeylockStatusEventArgs)
        LastState = e.LockState
        Check()
    End Sub

    ''' <summary>
    ''' WarningEnabled tracks whether the window is shown, so ShowWindow and HideWindow run only
    ''' when the state actually changes, not on every report.
    ''' </summary>
    Private Shared Sub Check()
        If Not Enabled Then
            If WarningEnabled Then
                WarningEnabled = False
                WinCon.HideWindow(GetType(KeylockWindow), True)
            End If
        ElseIf LastState <> DesiredState Then
            If Not WarningEnabled Then
                WarningEnabled = True
                WinCon.ShowWindow(GetType(KeylockWindow))
            End If
        ElseIf WarningEnabled Then
            WarningEnabled = False
            WinCon.HideWindow(GetType(KeylockWindow), True)
        End If
    End Sub

End Class
