Imports ElroDor.Tools.AnimationMaker

''' <summary>
''' Grows a panel, turns its colour and resizes it on a form, prints each end value, then closes.
''' </summary>
Module Program
    Sub Main()
        Dim Anim As New Animation
        Dim Box As New Panel With {.Location = New Point(10, 10), .Size = New Size(40, 40), .BackColor = Color.FromArgb(255, 0, 0, 0)}
        Dim Frm As New Form With {.Text = "AnimationMaker", .ClientSize = New Size(300, 200)}
        Frm.Controls.Add(Box)
        AddHandler Frm.Shown, Sub()
                                  Anim.IntegerAnimation(Box, "Width", 200, 500, 2)
                                  Console.WriteLine("Width: " & Box.Width)
                                  Anim.ColorAnimation(Box, "BackColor", Color.FromArgb(255, 200, 60, 20), 500, 4)
                                  Anim.SizeAnimation(Box, "Size", New Size(120, 120), 500)
                                  Dim Timer = Anim.BackgroundIntegerAnimation(Box, "Left", 100, 500, 3)
                                  ' The timer is disposed just before its last write, so the values are read on the next message.
                                  AddHandler Timer.Disposed, Sub() Frm.BeginInvoke(New MethodInvoker(Sub()
                                                                                                        Console.WriteLine("BackColor: " & Box.BackColor.ToString)
                                                                                                        Console.WriteLine("Size: " & Box.Size.ToString & ", Left: " & Box.Left)
                                                                                                        Frm.Close()
                                                                                                    End Sub))
                              End Sub
        Application.Run(Frm)
    End Sub
End Module
