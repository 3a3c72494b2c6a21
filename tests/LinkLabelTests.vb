''' <summary>
''' Tests the link-label widget: how the Value, SValue, RValue, IValue and CValue attributes become
''' its shown text, how Justification maps to TextAlign, word wrap, and that a click marks the link
''' visited and starts its URL. NewLink calls Initialize after adding the label to the form and
''' before showing it. The click test checks the URL was opened by a script that leaves a marker
''' file behind.
''' </summary>
Public Class LinkLabelTests
    ' A link label as a child widget on a shown form, set up as the Screen Builder creates it.
    Private Shared Function NewLink(ByVal f As Form) As WLinkLabel.WLinkLabel
        Dim l As New WLinkLabel.WLinkLabel()
        l.Name = "Link1"
        f.Controls.Add(l)
        l.Initialize()
        f.Show()
        Return l
    End Function

    <Fact>
    Public Sub ShownTextAsStringNumberOrComplexNumber()
        Using f As New Form()
            Dim l = NewLink(f)
            l.Attribute("Value") = "home page"
            Assert.Equal("home page", l.Text)
            l.Attribute("SVALUE") = "docs"
            Assert.Equal("docs", l.Attribute("VALUE"))
            ' Numbers from 0.1 up to 99999 show in fixed point, others in exponent notation.
            l.Attribute("RVALUE") = 12.5
            ' 12.5 lies between 0.1 and 99999, so it shows in fixed point.
            Assert.Equal(12.5.ToString("F"), l.Text)
            l.Attribute("RVALUE") = 123456.0
            ' 123456 lies past 99999, so it shows in exponent notation.
            Assert.Equal(123456.0.ToString("E"), l.Text)
            ' RVALUE reads back the number itself, not the formatted text.
            Assert.Equal(123456.0, l.Attribute("RVALUE"))
            l.Attribute("IVALUE") = 42
            Assert.Equal("42", l.Text)
            l.Attribute("SVALUE") = 3.5.ToString()
            ' The string "3.5" read as IVALUE gives 4, not 3.
            Assert.Equal(4, l.Attribute("IVALUE"))
            Dim c As New Complex_Number(1.5, 0.05)
            l.Attribute("CVALUE") = c
            ' The real part 1.5 is in range and shows in fixed point; the imaginary part 0.05 is
            ' below 0.1 and shows in exponent notation, with a space between.
            Assert.Equal(1.5.ToString("F") & " " & 0.05.ToString("E"), l.Text)
            Assert.Equal(c, l.Attribute("CVALUE"))
        End Using
    End Sub

    <Fact>
    Public Sub JustificationRowColumnAndWordWrap()
        Using f As New Form()
            Dim l = NewLink(f)
            ' A new label is centred both ways.
            Assert.Equal("MIDDLE,CENTER", l.Attribute("Justification"))
            l.Attribute("Justification") = "TOP,LEFT"
            Assert.Equal(ContentAlignment.TopLeft, l.TextAlign)
            ' Either order; a missing part stays at its default.
            l.Attribute("Justification") = "RIGHT,BOTTOM"
            ' Read back, the vertical part always comes first, whatever order it was set in.
            Assert.Equal("BOTTOM,RIGHT", l.Attribute("Justification"))
            l.Attribute("Justification") = "RIGHT"
            ' "RIGHT" alone sets the horizontal part; the vertical part stays at MIDDLE.
            Assert.Equal(ContentAlignment.MiddleRight, l.TextAlign)
            Assert.False(l.Attribute("WordWrap"))
            l.Attribute("WordWrap") = True
            ' Turning word wrap on leaves AutoEllipsis off.
            Assert.False(l.AutoEllipsis)
        End Using
    End Sub

    <Fact>
    Public Sub AClickMarksTheLinkVisitedAndOpensTheUrl()
        ' A fresh directory per run, so a marker left by an earlier run cannot pass the check.
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "wlinklabel_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim script = IO.Path.Combine(dir, "open.sh")
        Dim marker = IO.Path.Combine(dir, "opened")
        ' When the script runs it creates the marker file, so the file's presence shows the URL
        ' was opened.
        IO.File.WriteAllText(script, "#!/bin/sh" & vbLf & "touch '" & marker & "'" & vbLf)
        ' The script must be executable before it can be started as the URL.
        Process.Start("chmod", "+x " & script).WaitForExit()
        Using f As New Form()
            Dim l = NewLink(f)
            l.Attribute("Value") = "open it"
            ' With the text at the left edge, a press 10 pixels in at half height lands on it.
            l.Attribute("Justification") = "MIDDLE,LEFT"
            l.Attribute("Url") = script
            Assert.Equal(script, l.Attribute("URL"))
            ' Queued messages are handled before the simulated click.
            Application.DoEvents()
            Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
            Dim ea As New MouseEventArgs(MouseButtons.Left, 1, 10, l.Height \ 2, 0)
            ' OnMouseDown and OnMouseUp are protected members of Control, so they are called by
            ' reflection, a press and a release as a real click gives.
            GetType(Control).GetMethod("OnMouseDown", flags).Invoke(l, {ea})
            GetType(Control).GetMethod("OnMouseUp", flags).Invoke(l, {ea})
            Assert.True(l.LinkVisited)
            Dim waited = 0
            ' The script runs in another process, so the test polls up to 50 times at 100 ms,
            ' about five seconds, before giving up.
            Do While Not IO.File.Exists(marker) AndAlso waited < 50
                Threading.Thread.Sleep(100)
                waited += 1
            Loop
            Assert.True(IO.File.Exists(marker))
        End Using
    End Sub
End Class
