' Handles form key presses: Escape stops the run only when pressed again while ExitCooldown is
' above zero, Pause toggles pausing, and while unpaused the configured direction keys set movement
' flags.
Imports System.Math
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.Windows.Forms
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub Form1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            ' A first Escape only sets ExitCooldown to 60; a second Escape while it is still
            ' positive clears Running.
            If ExitCooldown > 0 Then
                Running = False
            Else
                ExitCooldown = 60
            End If
        ElseIf e.KeyCode = Keys.Pause Then
            Paused = Not Paused
        End If
        If Not Paused Then
            ' Direction keys count only in Regular, Scroll and Death modes, and this handler only
            ' ever sets the flags to True.
            If Dispmode = DispModes.Regular OrElse Dispmode = DispModes.Scroll OrElse Dispmode = DispModes.Death Then
                If e.KeyCode = LeftKey Then
                    GoLeft = True
                ElseIf e.KeyCode = UpKey Then
                    GoUp = True
                ElseIf e.KeyCode = RightKey Then
                    GoRight = True
                ElseIf e.KeyCode = DownKey Then
                    GoDown = True
                End If
            End If
        End If
    End Sub
End Class
