' Moves the player box in 4-pixel steps over a grid of 20-pixel map tiles, and decides from the
' tiles under its corners whether each step stands. KeyPressHandling takes one horizontal and one
' vertical step. For each step it tries SelfColWithLift, then GenCollDet with a blocking mask,
' then the matching direction test, and undoes the step when a wall test hits. Steps that reach a
' screen limit switch Dispmode to scrolling. Other steps can call SwapGates or change the tile
' just left behind. All tests read shared form state: Self, Map, MapID and the wall character
' lists.
Imports System.Data.SqlClient
Imports System.Drawing.Text
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.Runtime.InteropServices
Imports System.Math
Imports Microsoft.DirectX.AudioVideoPlayback

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Samples the tile under each corner of the 16x16 box (X to X+15, Y to Y+15) and returns True
    ''' when any of those characters occurs in Mask. For X=36, Y=40 the columns are 36\20=1 and
    ''' 51\20=2 and both rows are 2, so the box straddles two tiles of one row.
    ''' </summary>
    Private Function GenCollDet(ByVal Mask As String) As Boolean

        ' Corner order used by every check here: 0 top-left, 1 top-right, 2 bottom-left, 3
        ' bottom-right.
        Dim Chars(3) As Char

        Chars(0) = Map(Self.X \ 20, Self.Y \ 20, MapID)
        Chars(1) = Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)
        Chars(2) = Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)
        Chars(3) = Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)

        ' An empty Mask matches nothing, so the result is False.
        Return Mask.IndexOfAny(Chars) >= 0

    End Function

    ''' <summary>
    ''' Treats a step to the right as a crossing from the left column of corners (the tile being
    ''' left) into the right column (the tile being entered); a matching wall on either side blocks
    ''' the move.
    ''' </summary>
    Private Function RightCollDet() As Boolean

        Dim Chars(3) As Char

        Chars(0) = Map(Self.X \ 20, Self.Y \ 20, MapID)
        Chars(1) = Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)
        Chars(2) = Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)
        Chars(3) = Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)
        Dim Blocked As Boolean
        ' The single-line If...Else If tests bottom-left only when top-left did not match, which
        ' amounts to an OR of the two corners.
        If Not SrcBRightWll.IndexOf(Chars(0)) < 0 Then Blocked = True Else If Not SrcBRightWll.IndexOf(Chars(2)) < 0 Then Blocked = True
        ' Y mod 20 of 0 to 4 makes Y\20 equal (Y+15)\20, so the box lies in one row and the plain
        ' destination list applies; otherwise it straddles two rows and the upper and lower tiles
        ' use separate corner lists.
        If Self.Y Mod 20 <= 4 Then
            If Not DesBRightWll.IndexOf(Chars(1)) < 0 Then Blocked = True Else If Not DesBRightWll.IndexOf(Chars(3)) < 0 Then Blocked = True
        Else
            If Not DesBRightUpCrnWll.IndexOf(Chars(1)) < 0 Then Blocked = True Else If Not DesBRightDnCrnWll.IndexOf(Chars(3)) < 0 Then Blocked = True
        End If
        ' With X mod 20 of 0 to 4 the left and right corners share a column, so no tile border is
        ' being crossed and any hit above is discarded; e.g. X=44 gives columns 2 and 59\20=2.
        If Self.X Mod 20 <= 4 Then Blocked = False
        RightCollDet = Blocked

    End Function

    ''' <summary>
    ''' Mirror of RightCollDet: the right column (corners 1 and 3) is the tile being left and the
    ''' left column (0 and 2) the one entered.
    ''' </summary>
    Private Function LeftCollDet() As Boolean

        Dim Chars(3) As Char

        Chars(0) = Map(Self.X \ 20, Self.Y \ 20, MapID)
        Chars(1) = Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)
        Chars(2) = Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)
        Chars(3) = Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)
        Dim Blocked As Boolean
        If Not SrcBLeftWll.IndexOf(Chars(1)) < 0 Then Blocked = True Else If Not SrcBLeftWll.IndexOf(Chars(3)) < 0 Then Blocked = True
        If Self.Y Mod 20 <= 4 Then
            If Not DesBLeftWll.IndexOf(Chars(0)) < 0 Then Blocked = True Else If Not DesBLeftWll.IndexOf(Chars(2)) < 0 Then Blocked = True
        Else
            If Not DesBLeftUpCrnWll.IndexOf(Chars(0)) < 0 Then Blocked = True Else If Not DesBLeftDnCrnWll.IndexOf(Chars(2)) < 0 Then Blocked = True
        End If
        If Self.X Mod 20 <= 4 Then Blocked = False
        LeftCollDet = Blocked

    End Function

    ''' <summary>
    ''' Vertical form of the same test: the source is the bottom row (2, 3), the destination the top
    ''' row (0, 1), and X mod 20 picks between the plain list and the left and right corner lists.
    ''' </summary>
    Private Function UpCollDet() As Boolean

        Dim Chars(3) As Char

        Chars(0) = Map(Self.X \ 20, Self.Y \ 20, MapID)
        Chars(1) = Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)
        Chars(2) = Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)
        Chars(3) = Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)
        Dim Blocked As Boolean
        If Not SrcBUpWll.IndexOf(Chars(2)) < 0 Then Blocked = True Else If Not SrcBUpWll.IndexOf(Chars(3)) < 0 Then Blocked = True
        If Self.X Mod 20 <= 4 Then
            If Not DesBUpWll.IndexOf(Chars(0)) < 0 Then Blocked = True Else If Not DesBUpWll.IndexOf(Chars(1)) < 0 Then Blocked = True
        Else
            If Not DesBUpLfCrnWll.IndexOf(Chars(0)) < 0 Then Blocked = True Else If Not DesBUpRtCrnWll.IndexOf(Chars(1)) < 0 Then Blocked = True
        End If
        ' Box lies within one row, so no row border is crossed.
        If Self.Y Mod 20 <= 4 Then Blocked = False
        UpCollDet = Blocked

    End Function

    ''' <summary>
    ''' Source is the top row (0, 1), destination the bottom row (2, 3); the rest follows UpCollDet.
    ''' </summary>
    Private Function DownCollDet() As Boolean

        Dim Chars(3) As Char

        Chars(0) = Map(Self.X \ 20, Self.Y \ 20, MapID)
        Chars(1) = Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)
        Chars(2) = Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)
        Chars(3) = Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)
        Dim Blocked As Boolean
        If Not SrcBDownWll.IndexOf(Chars(0)) < 0 Then Blocked = True Else If Not SrcBDownWll.IndexOf(Chars(1)) < 0 Then Blocked = True
        If Self.X Mod 20 <= 4 Then
            If Not DesBDownWll.IndexOf(Chars(2)) < 0 Then Blocked = True Else If Not DesBDownWll.IndexOf(Chars(3)) < 0 Then Blocked = True
        Else
            If Not DesBDownLfCrnWll.IndexOf(Chars(2)) < 0 Then Blocked = True Else If Not DesBDownRtCrnWll.IndexOf(Chars(3)) < 0 Then Blocked = True
        End If
        If Self.Y Mod 20 <= 4 Then Blocked = False
        DownCollDet = Blocked

    End Function

    ''' <summary>
    ''' Applies at most one horizontal step (left wins over right) and at most one vertical step (up
    ''' wins over down) per call. Each axis runs its own tests, so a blocked horizontal step does
    ''' not stop the vertical one.
    ''' </summary>
    Private Sub KeyPressHandling(ByVal ProcLeft As Boolean, ByVal ProcUp As Boolean, ByVal ProcRight As Boolean, ByVal ProcDown As Boolean, ByVal AutoFace As Boolean)

        Dim Cur As String
        ' Without a raft, "2" and the characters v, w, x and y join the blocking mask; with one,
        ' those tiles are passable.
        If HasRaft Then
            Cur = GeneralWall
        Else
            Cur = GeneralWall & "2" & "vwxy"
        End If

        If ProcLeft Then

            ' SDir codes here are 0 left, 1 up, 2 right and 3 down. They are set only when
            ' AutoFace is True, so a caller can move without turning.
            If AutoFace Then
                SDir = 0
            End If
            ' Snaps X down to a multiple of 4 so later steps stay aligned: X=37 becomes 36, and
            ' X=36 becomes 32.
            If Self.X Mod 4 = 0 Then
                Self.X -= 4
            Else
                Self.X -= Self.X Mod 4
            End If
            Dim LiftHit As Integer
            ' 255 is the no-lift value. SelfLift is cleared, then set to the lift index; a lift
            ' hit skips the wall tests and keeps the step.
            LiftHit = SelfColWithLift()
            SelfLift = 255
            If LiftHit <> 255 Then
                SelfLift = LiftHit
            ElseIf GenCollDet(Cur) = True Then
                Self.Offset(4, 0)
            ElseIf LeftCollDet() = True Then
                Self.Offset(4, 0)
            ElseIf Self.X = 4 Then
                Dispmode = DispModes.Scroll
                SecTick = 0
                ScrollDir = 0
            Else
                ' X mod 20 = 16 occurs on exactly one 4-pixel step: the one whose left edge has
                ' just entered column X\20. A U, V or W tile there therefore toggles its gate pair
                ' once per crossing. Only the first matching branch of this chain fires.
                If (Map(Self.X \ 20, Self.Y \ 20, MapID)(0) = "U"c OrElse Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "U"c) AndAlso Self.X Mod 20 = 16 Then
                    SwapGates("O"c, "P"c)
                ElseIf (Map(Self.X \ 20, Self.Y \ 20, MapID)(0) = "V"c OrElse Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "V"c) AndAlso Self.X Mod 20 = 16 Then
                    SwapGates("Q"c, "R"c)
                ElseIf (Map(Self.X \ 20, Self.Y \ 20, MapID)(0) = "W"c OrElse Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "W"c) AndAlso Self.X Mod 20 = 16 Then
                    SwapGates("S"c, "T"c)
                ElseIf Map((Self.X + 16) \ 20, Self.Y \ 20, MapID)(0) = "["c AndAlso Self.X Mod 20 = 4 Then
                    Map((Self.X + 16) \ 20, Self.Y \ 20, MapID) = "2"
                ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "["c AndAlso Self.X Mod 20 = 4 Then
                    Map((Self.X + 16) \ 20, (Self.Y + 16 - 1) \ 20, MapID) = "2"
                ElseIf Map((Self.X + 16) \ 20, Self.Y \ 20, MapID)(0) = "\"c AndAlso Self.X Mod 20 = 4 Then
                    Map((Self.X + 16) \ 20, Self.Y \ 20, MapID) = "["
                ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "\"c AndAlso Self.X Mod 20 = 4 Then
                    Map((Self.X + 16) \ 20, (Self.Y + 16 - 1) \ 20, MapID) = "["
                ElseIf Map((Self.X + 16) \ 20, Self.Y \ 20, MapID)(0) = "]"c AndAlso Self.X Mod 20 = 4 Then
                    Map((Self.X + 16) \ 20, Self.Y \ 20, MapID) = "\"
                ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "]"c AndAlso Self.X Mod 20 = 4 Then
                    Map((Self.X + 16) \ 20, (Self.Y + 16 - 1) \ 20, MapID) = "\"
                End If
            End If

        ElseIf ProcRight Then

            If AutoFace Then
                SDir = 2
            End If
            ' Rounds X up to the next multiple of 4: X=37 becomes 40, and X=36 becomes 40.
            If Self.X Mod 4 = 0 Then
                Self.X += 4
            Else
                Self.X += 4 - (Self.X Mod 4)
            End If
            Dim LiftHit As Integer
            LiftHit = SelfColWithLift()
            SelfLift = 255
            If LiftHit <> 255 Then
                SelfLift = LiftHit
            ElseIf GenCollDet(Cur) = True Then
                Self.Offset(-4, 0)
            ElseIf RightCollDet() = True Then
                Self.Offset(-4, 0)
            ElseIf Self.X = 780 Then
                Dispmode = DispModes.Scroll
                SecTick = 0
                ScrollDir = 2
            Else
                ' X mod 20 = 8 puts the right edge at offset 3 of column (X+15)\20; this is the
                ' step that first enters that column.
                If (Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0) = "U"c OrElse Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "U"c) AndAlso Self.X Mod 20 = 8 Then
                    SwapGates("O"c, "P"c)
                ElseIf (Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0) = "V"c OrElse Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "V"c) AndAlso Self.X Mod 20 = 8 Then
                    SwapGates("Q"c, "R"c)
                ElseIf (Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0) = "W"c OrElse Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "W"c) AndAlso Self.X Mod 20 = 8 Then
                    SwapGates("S"c, "T"c)
                ElseIf Map((Self.X - 4) \ 20, Self.Y \ 20, MapID)(0) = "["c AndAlso Self.X Mod 20 = 0 Then
                    Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "2"
                ElseIf Map((Self.X - 4) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "["c AndAlso Self.X Mod 20 = 0 Then
                    Map((Self.X - 4) \ 20, (Self.Y + 16 - 1) \ 20, MapID) = "2"
                ElseIf Map((Self.X - 4) \ 20, Self.Y \ 20, MapID)(0) = "\"c AndAlso Self.X Mod 20 = 0 Then
                    Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "["
                ElseIf Map((Self.X - 4) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "\"c AndAlso Self.X Mod 20 = 0 Then
                    Map((Self.X - 4) \ 20, (Self.Y + 16 - 1) \ 20, MapID) = "["
                ElseIf Map((Self.X - 4) \ 20, Self.Y \ 20, MapID)(0) = "]"c AndAlso Self.X Mod 20 = 0 Then
                    Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "\"
                ElseIf Map((Self.X - 4) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "]"c AndAlso Self.X Mod 20 = 0 Then
                    Map((Self.X - 4) \ 20, (Self.Y + 16 - 1) \ 20, MapID) = "\"
                End If
            End If

        End If
        If ProcUp Then

            If AutoFace Then
                SDir = 1
            End If
            ' Same snapping as for a left step, applied to Y.
            If Self.Y Mod 4 = 0 Then
                Self.Y -= 4
            Else
                Self.Y -= Self.Y Mod 4
            End If
            Dim LiftHit As Integer
            LiftHit = SelfColWithLift()
            ' Clearing SelfLift again here means that when both axes move, the vertical result is
            ' the one kept.
            SelfLift = 255
            If LiftHit <> 255 Then
                SelfLift = LiftHit
            ElseIf GenCollDet(Cur) = True Then
                Self.Offset(0, 4)
            ElseIf UpCollDet() = True Then
                Self.Offset(0, 4)
            ElseIf Self.Y = 4 Then
                If Dispmode = DispModes.Scroll Then
                    Self.Offset(0, 4)
                Else
                    Dispmode = DispModes.Scroll
                    SecTick = 0
                    ScrollDir = 1
                End If
            Else
                ' Y mod 20 = 16 marks the step whose top edge has just entered row Y\20.
                If (Map(Self.X \ 20, Self.Y \ 20, MapID)(0) = "U"c OrElse Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0) = "U"c) AndAlso Self.Y Mod 20 = 16 Then
                    SwapGates("O"c, "P"c)
                ElseIf (Map(Self.X \ 20, Self.Y \ 20, MapID)(0) = "V"c OrElse Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0) = "V"c) AndAlso Self.Y Mod 20 = 16 Then
                    SwapGates("Q"c, "R"c)
                ElseIf (Map(Self.X \ 20, Self.Y \ 20, MapID)(0) = "W"c OrElse Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0) = "W"c) AndAlso Self.Y Mod 20 = 16 Then
                    SwapGates("S"c, "T"c)
                ElseIf Map(Self.X \ 20, (Self.Y + 16) \ 20, MapID)(0) = "["c AndAlso Self.Y Mod 20 = 4 Then
                    Map(Self.X \ 20, (Self.Y + 16) \ 20, MapID) = "2"
                ElseIf Map((Self.X + 16 - 1) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "["c AndAlso Self.Y Mod 20 = 4 Then
                    Map((Self.X + 16 - 1) \ 20, (Self.Y + 16) \ 20, MapID) = "2"
                ElseIf Map(Self.X \ 20, (Self.Y + 16) \ 20, MapID)(0) = "\"c AndAlso Self.Y Mod 20 = 4 Then
                    Map(Self.X \ 20, (Self.Y + 16) \ 20, MapID) = "["
                ElseIf Map((Self.X + 16 - 1) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "\"c AndAlso Self.Y Mod 20 = 4 Then
                    Map((Self.X + 16 - 1) \ 20, (Self.Y + 16) \ 20, MapID) = "["
                ElseIf Map(Self.X \ 20, (Self.Y + 16) \ 20, MapID)(0) = "]"c AndAlso Self.Y Mod 20 = 4 Then
                    Map(Self.X \ 20, (Self.Y + 16) \ 20, MapID) = "\"
                ElseIf Map((Self.X + 16 - 1) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "]"c AndAlso Self.Y Mod 20 = 4 Then
                    Map((Self.X + 16 - 1) \ 20, (Self.Y + 16) \ 20, MapID) = "\"
                End If
            End If
        ElseIf ProcDown Then

            If AutoFace Then
                SDir = 3
            End If
            ' Rounds Y up to the next multiple of 4.
            If Self.Y Mod 4 = 0 Then
                Self.Y += 4
            Else
                Self.Y += 4 - (Self.Y Mod 4)
            End If
            Dim LiftHit As Integer
            LiftHit = SelfColWithLift()
            SelfLift = 255
            If LiftHit <> 255 Then
                SelfLift = LiftHit
            ElseIf GenCollDet(Cur) = True Then
                Self.Offset(0, -4)
            ElseIf DownCollDet() = True Then
                Self.Offset(0, -4)
            ElseIf Self.Y = 580 Then
                If Dispmode = DispModes.Scroll Then
                    Self.Offset(0, -4)
                Else
                    Dispmode = DispModes.Scroll
                    SecTick = 0
                    ScrollDir = 3
                End If
            Else
                ' Y mod 20 = 8 means the bottom edge (Y+15) has just entered row (Y+15)\20.
                If (Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "U"c OrElse Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "U"c) AndAlso Self.Y Mod 20 = 8 Then
                    SwapGates("O"c, "P"c)
                ElseIf (Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "V"c OrElse Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "V"c) AndAlso Self.Y Mod 20 = 8 Then
                    SwapGates("Q"c, "R"c)
                ElseIf (Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "W"c OrElse Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "W"c) AndAlso Self.Y Mod 20 = 8 Then
                    SwapGates("S"c, "T"c)
                ElseIf Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID)(0) = "["c AndAlso Self.Y Mod 20 = 0 Then
                    Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID) = "2"
                ElseIf Map((Self.X + 16 - 1) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "["c AndAlso Self.Y Mod 20 = 0 Then
                    Map((Self.X + 16 - 1) \ 20, (Self.Y - 4) \ 20, MapID) = "2"
                ElseIf Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID)(0) = "\"c AndAlso Self.Y Mod 20 = 0 Then
                    Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID) = "["
                ElseIf Map((Self.X + 16 - 1) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "\"c AndAlso Self.Y Mod 20 = 0 Then
                    Map((Self.X + 16 - 1) \ 20, (Self.Y - 4) \ 20, MapID) = "["
                ElseIf Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID)(0) = "]"c AndAlso Self.Y Mod 20 = 0 Then
                    Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID) = "\"
                ElseIf Map((Self.X + 16 - 1) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "]"c AndAlso Self.Y Mod 20 = 0 Then
                    Map((Self.X + 16 - 1) \ 20, (Self.Y - 4) \ 20, MapID) = "\"
                End If
            End If
        End If

    End Sub

End Class
