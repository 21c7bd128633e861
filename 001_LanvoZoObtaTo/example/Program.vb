''' <summary>
''' A program that calls the library, as any other would: it opens the log, logs one entry per line of
''' standard input ("source|message|priority", the priority an EPrio name, Normal when left out) and
''' shows the entries in a LogConsole panel, or with --window in a Form that holds the EventLog control.
''' At the end of input it closes the log.
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        AddHandler ObtaTo.Connect, Sub(pName, pVersion, pComment) Console.WriteLine("Connecté à {0} {1} ({2})", pName, pVersion, pComment)
        AddHandler ObtaTo.Deconnect, Sub(pRaison, pDescription, pComment) Console.WriteLine("Déconnecté : {0}, {1} ({2})", pRaison, pDescription, pComment)
        ObtaTo.CreateLog("ObtaToExample", "1.0", "Exemple LanvoZo.ObtaTo")

        If args.Length > 0 AndAlso args(0) = "--window" Then
            Dim lForm As New Form With {.Text = "ObtaToExample", .Width = 600, .Height = 300}
            lForm.Controls.Add(New LanvoZo.ObtaTo.EventLog With {.Dock = DockStyle.Fill})
            Dim lReader As New Threading.Thread(Sub()
                                                    ReadEntries()
                                                    lForm.Invoke(New MethodInvoker(AddressOf lForm.Close))
                                                End Sub)
            lReader.IsBackground = True
            AddHandler lForm.Shown, Sub() lReader.Start()
            Application.Run(lForm)
        Else
            Console.Clear()
            Dim lPanel As New ObtaTo.LogConsole(0, 10)
            Console.SetCursorPosition(0, 10)
            ReadEntries()
        End If
        ObtaTo.CloseLog(True)
    End Sub

    Private Sub ReadEntries()
        Dim lLine As String = Console.ReadLine
        Do While lLine IsNot Nothing
            Dim lParts As String() = lLine.Split("|"c)
            Dim lPrio As ObtaTo.EPrio = ObtaTo.EPrio.Normal
            If lParts.Length > 2 Then lPrio = [Enum].Parse(GetType(ObtaTo.EPrio), lParts(2), True)
            ObtaTo.AddLog(lParts(0), If(lParts.Length > 1, lParts(1), ""), lPrio)
            lLine = Console.ReadLine
        Loop
    End Sub
End Module
