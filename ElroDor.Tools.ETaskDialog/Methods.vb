' Helpers for the task dialog code: they find a DialogButton or a control by an integer id, test
' whether an id is present, convert DialogButton arrays into TaskDialogTools.CustomButton arrays
' with the same Id and Text, and scale an image to fit a box. Option Strict Off lets the control
' lookup compare a late-bound Tag with an integer.
Option Strict Off
Option Explicit On
Imports System.Collections.Generic

Module Methods

    ''' <summary>
    ''' Scans in array order and returns the first button whose Id matches, so with duplicate ids
    ''' the earliest wins. Returns Nothing when no button matches.
    ''' </summary>
    Public Function GetFromId(DialogButtons() As DialogButton, Id As Integer) As DialogButton
        Dim X As Integer
        For X = 0 To DialogButtons.Length - 1
            If DialogButtons(X).Id = Id Then Return DialogButtons(X)
        Next
        'Default empty
        Return Nothing
    End Function
    ''' <summary>
    ''' No return type is declared, so the result is typed Object. ToCustomButtons adds it to a
    ''' typed list through an implicit conversion.
    ''' </summary>
    Public Function ToCustomButton(DialogButton As DialogButton)
        Return New TaskDialogTools.CustomButton(DialogButton.Id, DialogButton.Text)
    End Function
    Public Function ToCustomButtons(DialogButtons() As DialogButton) As TaskDialogTools.CustomButton()
        Dim List As List(Of TaskDialogTools.CustomButton) = New List(Of TaskDialogTools.CustomButton)
        For Each DB As DialogButton In DialogButtons
            List.Add(ToCustomButton(DB))
        Next
        Return List.ToArray
    End Function
    ''' <summary>
    ''' Matches on each control's Tag rather than its Id, with the comparison done late-bound. The
    ''' first match is returned, and Nothing if there is none.
    ''' </summary>
    Public Function GetFromId(Controls As Control.ControlCollection, Id As Integer) As Control
        For Each Control In Controls
            If Control.tag = Id Then Return Control
        Next
        'Default empty
        Return Nothing
    End Function
    Public Function ResizeBitmap(ByVal SrcImg As Image, ByVal NewWidth As Integer, ByVal NewHeight As Integer) As Image
        Dim RescaleX As Single = NewWidth / CSng(SrcImg.Width)
        Dim RescaleY As Single = NewHeight / CSng(SrcImg.Height)
        ' Taking the smaller ratio keeps the aspect ratio and fits inside the box: 200x100 into
        ' 50x50 gives 0.25 and 0.5, so the scale is 0.25 and the result is 50x25.
        Dim Scale As Single = If(RescaleY < RescaleX, RescaleY, RescaleX)
        Dim ImgWidth As Integer = CInt(Fix(SrcImg.Width * Scale))
        Dim ImgHeight As Integer = CInt(Fix(SrcImg.Height * Scale))
        Dim NewBmp As New Bitmap(ImgWidth, ImgHeight)
        Using NewGrph As Graphics = Graphics.FromImage(NewBmp)
            NewGrph.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            NewGrph.DrawImage(SrcImg, 0, 0, ImgWidth, ImgHeight)
        End Using
        Return NewBmp
    End Function
    ''' <summary>
    ''' Uses the same matching rule as GetFromId but only reports whether a match exists.
    ''' </summary>
    Public Function DoesHaveThis(Id As Integer, DialogButtons() As DialogButton) As Boolean
        For Each DB As DialogButton In DialogButtons
            If DB.Id = Id Then Return True
        Next
        Return False
    End Function
End Module
