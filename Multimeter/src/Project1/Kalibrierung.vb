' Runs a step-by-step calibration dialog for a measuring device. Each click on B_OK advances the
' status counter. Sampling steps start a MainForm transfer with a CalWert selector; on the next
' click the transfer is stopped and an averaged AD reading is stored in X, and a later click reads
' the user's reference value from T_Input into Y. Eight point pairs give four straight lines: a
' lower and an upper voltage range, and a lower and an upper current range. Their slopes and
' offsets are scaled to integers and shown beside MainForm's current coefficients. A final
' confirmation packs them into twelve bytes, writes each one with MainForm.WriteToPIC, and copies
' them into MainForm only if no write failed; cancelling or finishing clears MainForm.calibrate
' and closes the form.
Namespace Project1
Public Class Kalibrierung
    ''' <summary>
    ''' Wizard step, 0 to 13; it starts at 0, and each case sets the next value, so the Select in
    ''' B_OK_Click decides what the next click does.
    ''' </summary>
    Public status As Byte
    ''' <summary>
    ''' Integer coefficients for the four ranges, filled in step 12 and shown against MainForm's
    ''' fields of the same names; voltage ranges are scaled by 100, current ranges by 1000.
    ''' </summary>
    Dim VHStg As Integer
    Dim VHOff As Integer
    Dim VLStg As Integer
    Dim VLOff As Integer
    Dim IHStg As Integer
    Dim IHOff As Integer
    Dim ILStg As Integer
    Dim ILOff As Integer

    ''' <summary>
    ''' Byte image for the device: for each range the slope high byte, the slope low byte and the
    ''' offset plus one, in the order VL, VH, IL, IH at indices 0 to 11.
    ''' </summary>
    Dim PICPar(12) As Byte
    ''' <summary>
    ''' Scratch slope and intercept, overwritten for each of the four ranges in step 12.
    ''' </summary>
    Dim Off As Double
    Dim Stg As Double
    ''' <summary>
    ''' Y holds reference values in volts or amps and X the matching averaged AD readings; the pairs
    ''' (0,1), (2,3), (4,5) and (6,7) each define one line.
    ''' </summary>
    Dim Y(7) As Double
    Dim X(7) As Double


    ''' <summary>
    ''' Leaves calibration at any step without sending anything or changing MainForm's coefficients.
    ''' </summary>
    Private Sub B_Abbruch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_Abbruch.Click
        MainForm.calibrate = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Each click runs exactly one case and then sets status to the next step. Odd steps stop the
    ''' running transfer and sample it, and even steps from 2 to 12 read a typed reference value.
    ''' </summary>
    Private Sub B_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_OK.Click
        Dim i As Byte
        Dim Error_Flag As Boolean
        Dim Flag As Boolean
        Select Case status
            Case 0
                status = 1
                T_Hinweis.Text = "Ausgangsspannung auf 0,2-0,5V einstellen - ca 2 Sek stabil halten." + vbCrLf + _
                                 "Spannung mit separatem Referenzmessgerät messen und merken." + vbCrLf + _
                                 "Spannung eingestellt, 2 Sek stabil und Messwert gemerkt?"
                B_OK.Text = "Ja"
                MainForm.CalWert = 1 ' Y-Wert auf unterem Kalibrierpunkt
                ' The transfer runs while the user settles the source, and the next click stops it
                ' before CalcAvgAD is read.
                MainForm.StartTransfer(1)

            Case 1
                MainForm.StopTransfer()
                X(0) = MainForm.CalcAvgAD()
                status = 2
                T_Hinweis.Text = "Gemerkte Messspannung in Textfeld eingeben" + vbCrLf + _
                                 "Danach OK drücken"
                B_OK.Text = "OK"

            Case 2
                ' CDbl parses with the current culture; if it throws, the status assignment below
                ' is not reached, so status keeps its value.
                Y(0) = CDbl(T_Input.Text)
                status = 3
                T_Hinweis.Text = "Ausgangsspannung auf 4,5-5,5V einstellen - ca 2sek stabil halten." + vbCrLf + _
                                 "Spannung mit separatem Referenzmessgerät messen und merken." + vbCrLf + _
                                 "Spannung eingestellt, 2 Sek stabil und Messwert gemerkt?"
                B_OK.Text = "Ja"
                MainForm.CalWert = 1 ' Ist der Y-Wert vom nächsten Durchgang und Y-Wert von 
                ' vorigem Durchgang also Y-Wert2 <> Y-Wert1
                MainForm.StartTransfer(1)

            Case 3
                MainForm.StopTransfer()
                X(1) = MainForm.CalcAvgAD()
                ' X(2) is read right after CalWert changes to 0, with no transfer stopped or
                ' started in between. It is paired with Y(2) = Y(1), so the upper voltage line
                ' starts at the same reference voltage at which the lower line ends.
                MainForm.CalWert = 0 ' Offset messen
                X(2) = MainForm.CalcAvgAD()
                status = 4
                T_Hinweis.Text = "Gemerkte Messspannung in Textfeld eingeben" + vbCrLf + _
                                 "Danach OK drücken"
                B_OK.Text = "OK"

            Case 4
                Y(1) = CDbl(T_Input.Text)
                ' The 4.5-5.5 V reference is the second point of the lower voltage line and the
                ' first point of the upper one.
                Y(2) = Y(1)
                status = 5
                T_Hinweis.Text = "Ausgangsspannung auf 20-40V einstellen - ca 2sek stabil halten." + vbCrLf + _
                                 "Spannung mit separatem Referenzmessgerät messen und merken." + vbCrLf + _
                                 "Spannung eingestellt, 2 Sek stabil und Messwert gemerkt?"
                B_OK.Text = "Ja"
                MainForm.CalWert = 0 ' Offset Y3-Wert(4).
                MainForm.StartTransfer(1)

            Case 5
                MainForm.StopTransfer()
                X(3) = MainForm.CalcAvgAD()
                status = 6
                T_Hinweis.Text = "Gemerkte Messspannung in Textfeld eingeben" + vbCrLf + _
                                 "Danach OK drücken"
                B_OK.Text = "OK"

            Case 6
                Y(3) = CDbl(T_Input.Text)
                status = 7
                T_Hinweis.Text = "Ausgangsstrom auf 10-20mA einstellen - ca 2sek stabil halten." + vbCrLf + _
                                 "Strom mit separatem Referenzmessgerät messen und merken." + vbCrLf + _
                                 "Strom eingestellt, 2 Sek stabil und Messwert gemerkt?"
                B_OK.Text = "Ja"
                MainForm.CalWert = 3 ' Y-Wert untere Stromposition
                MainForm.StartTransfer(1)

            Case 7
                MainForm.StopTransfer()
                X(4) = MainForm.CalcAvgAD()
                status = 8
                T_Hinweis.Text = "Gemerkten Messstrom in mA in Textfeld eingeben" + vbCrLf + _
                                 "Danach OK drücken"
                B_OK.Text = "OK"

            Case 8
                ' Entered in mA and divided by 1000, so Y(4) and Y(5) are in amps like Y(7); for
                ' example, typing 15 gives 0.015.
                Y(4) = CDbl(T_Input.Text) / 1000
                status = 9
                T_Hinweis.Text = "Ausgangsstrom auf 350-450mA einstellen - ca 2sek stabil halten." + vbCrLf + _
                                 "Strom mit separatem Referenzmessgerät messen und merken." + vbCrLf + _
                                 "Strom eingestellt, 2 Sek stabil und Messwert gemerkt?"
                B_OK.Text = "Ja"
                MainForm.CalWert = 3 ' Vorigen Y-Wert verwenden (nicht verändern)
                MainForm.StartTransfer(1)

            Case 9
                MainForm.StopTransfer()
                X(5) = MainForm.CalcAvgAD()
                MainForm.CalWert = 2 ' Offset messen, dabei sollte der Y-Wert = 0 sein (will heißen
                ' keine Offsetkompensation vornehmen und keine Spannung an den Eingängen anlegen).
                X(6) = MainForm.CalcAvgAD()
                status = 10
                T_Hinweis.Text = "Gemerkten Messstrom in mA in Textfeld eingeben" + vbCrLf + _
                                 "Danach OK drücken"
                B_OK.Text = "OK"

            Case 10
                Y(5) = CDbl(T_Input.Text) / 1000
                Y(6) = Y(5)

                status = 11
                T_Hinweis.Text = "Ausgangsstrom auf ca. 3-5A einstellen - ca 2sek stabil halten." + vbCrLf + _
                                 "Strom mit separatem Referenzmessgerät messen und merken." + vbCrLf + _
                                 "Strom eingestellt, 2 Sek stabil und Messwert gemerkt?"
                B_OK.Text = "Ja"
                MainForm.CalWert = 2 ' Offset Y7=Y6-Wert (Y-Offset sagen wir mal der Einfachheit halber)
                MainForm.StartTransfer(1)

            Case 11
                MainForm.StopTransfer()
                X(7) = MainForm.CalcAvgAD()
                status = 12
                T_Hinweis.Text = "Gemerkten Messstrom in A in Textfeld eingeben" + vbCrLf + _
                                 "Danach OK drücken"
                B_OK.Text = "OK"

            Case 12
                ' Entered directly in amps, unlike the two mA steps.
                Y(7) = CDbl(T_Input.Text)
                status = 13

                ' Jetzt die Daten auswerten und berechnen.
                Stg = (Y(1) - Y(0)) / (X(1) - X(0)) ' Kennlinienanstieg (K12) berechnen (Stg)
                ' Two-point line through (X0,Y0) and (X1,Y1). For example, Y0=0.3, X0=60, Y1=5.0
                ' and X1=1000 give Stg=4.7/940=0.005 and Off=0.3-60*0.005=0. The two X readings of
                ' each pair must differ for the slope to be a finite number.
                Off = Y(0) - X(0) * Stg ' Y-Achsenabschnitt (Off) berechnen (VLOFF)
                ' PIC-konforme Konstanten berechnen 
                VLStg = CInt(Math.Round(Stg * 512 * 100))
                ' The slope is stored as Stg*512*100 and the offset as Off*2*100, both passed
                ' through Math.Round, which rounds halves to even. The example above gives
                ' VLStg=round(0.005*51200)=256 and VLOff=0.
                VLOff = CInt(Math.Round(Off * 2 * 100))
                Stg = (Y(3) - Y(2)) / (X(3) - X(2)) ' Kennlinienanstieg (K34) berechnen (Stg)
                Off = Y(2) - X(2) * Stg ' Y-Achsenabschnitt (Off) berechnen (VHOFF)

                VHStg = CInt(Math.Round(Stg * 512 * 100))
                VHOff = CInt(Math.Round(Off * 2 * 100))
                Stg = (Y(5) - Y(4)) / (X(5) - X(4)) ' Kennlinienanstieg (K56) berechnen (Stg)
                Off = Y(4) - X(4) * Stg ' Y-Achsenabschnitt (Off) berechnen (ILOFF)

                ' Current ranges use the factor 1000 instead of 100; for example, Stg=0.0005 gives
                ' ILStg=round(0.0005*512000)=256.
                ILStg = CInt(Math.Round(Stg * 512 * 1000))
                ILOff = CInt(Math.Round(Off * 2 * 1000))
                Stg = (Y(7) - Y(6)) / (X(7) - X(6)) ' Kennlinienanstieg (K78) berechnen (Stg)
                Off = Y(6) - X(6) * Stg ' Y-Achsenabschnitt (Off) berechnen (IHOFF)
                IHStg = CInt(Math.Round(Stg * 512 * 1000))
                IHOff = CInt(Math.Round(Off * 2 * 1000))
                ' Jetzt die Ergebnisse darstellen 
                T_Hinweis.Text = "Messwerte sind vollständig aufgenommen." + vbCrLf + _
                                 "Folgendes sind die alten und die neuen Kalibrierungskoeefizienten:" + vbCrLf + _
                                 "Alt: VHStg=" + MainForm.VHStg.ToString + ", VHOff=" & MainForm.VHOff.ToString + _
                                 " - Neu: VHStg=" + VHStg.ToString + ", VHOff=" & VHOff.ToString + vbCrLf + _
                                 "Alt: VLStg=" + MainForm.VLStg.ToString + ", VLOff=" & MainForm.VLOff.ToString + _
                                 " - Neu: VLStg=" + VLStg.ToString + ", VLOff=" & VLOff.ToString + vbCrLf + _
                                 "Alt: IHStg=" + MainForm.IHStg.ToString + ", IHOff=" & MainForm.IHOff.ToString + _
                                 " - Neu: IHStg=" + IHStg.ToString + ", IHOff=" & IHOff.ToString + vbCrLf + _
                                 "Alt: ILStg=" + MainForm.ILStg.ToString + ", ILOff=" & MainForm.ILOff.ToString + _
                                 " - Neu: ILStg=" + ILStg.ToString + ", ILOff=" & ILOff.ToString + vbCrLf + _
                                 "Neue Koeffizienten auf Gerät übertragen und damit die alten überschreiben?"
                ' The next click runs step 13, which sends these values; cancelling here discards
                ' them.
                B_OK.Text = "Ja - übertragen!"


            Case 13
                ' Bei der Anforderung zum Übertragen auf das Gerät dürfen vorerst die KAL-MainForm-Werte
                ' nicht auf den neuen Kalibrierkoeffizienten gesetzt werden. Damit die abgelesenen Messwerte
                ' dem Koeffizienten noch zugeordnet werden könnnen bzw. überprüft werden können.
                ' Wird aber die Übertragung erfolgreich abgeschlossen, so gelten die neuen Koeffizienten.
                ' PIC-Parameter zusammensetzen
                Error_Flag = False
                Try
                    ' Each slope is split into a high byte (\ 256) and a low byte (Mod 256): 256
                    ' becomes 1 and 0, and 1000 becomes 3 and 232.
                    PICPar(0) = CByte(VLStg \ 256)
                    PICPar(1) = CByte(VLStg Mod 256)
                    ' The offset travels as a single byte shifted up by one, so VLOff=0 is sent as
                    ' 1 and VLOff=-1 as 0.
                    PICPar(2) = CByte(VLOff + 1)
                    PICPar(3) = CByte(VHStg \ 256)
                    PICPar(4) = CByte(VHStg Mod 256)
                    PICPar(5) = CByte(VHOff + 1)
                    PICPar(6) = CByte(ILStg \ 256)
                    PICPar(7) = CByte(ILStg Mod 256)
                    PICPar(8) = CByte(ILOff + 1)
                    PICPar(9) = CByte(IHStg \ 256)
                    PICPar(10) = CByte(IHStg Mod 256)
                    PICPar(11) = CByte(IHOff + 1)
                Catch ex As OverflowException
                    ' A slope outside 0..65535 or an offset outside -1..254 has no byte form on
                    ' the device, so nothing is written.
                    MsgBox("Koeffizienten außerhalb des Wertebereichs des PIC.")
                    Error_Flag = True
                End Try

                ' PIC-Parameter übertragen
                ' The loop does not stop at the first failure: every address 0..11 is attempted
                ' and each failed one is reported on its own.
                If Not Error_Flag Then
                    For i = 0 To 11
                        ' WriteToPIC receives the address and the byte, and its Boolean result
                        ' alone decides whether that address counts as written.
                        Flag = MainForm.WriteToPIC(i, PICPar(i))
                        If Not Flag Then
                            MsgBox("Fehler bei Übertragung von Adresse " & i.ToString)
                            Error_Flag = True
                        End If
                    Next
                End If
                ' Any range or write error keeps MainForm's old coefficients, even when some
                ' addresses were already written before a later one failed.
                If Error_Flag Then
                    MsgBox("Es traten Fehler bei der Übertragung an den PIC auf.")
                Else
                    ' These copies happen only after all twelve writes reported success, so
                    ' MainForm's coefficients change together.
                    MainForm.VHStg = VHStg
                    MainForm.VHOff = VHOff
                    MainForm.VLStg = VLStg
                    MainForm.VLOff = VLOff
                    MainForm.IHStg = IHStg
                    MainForm.IHOff = IHOff
                    MainForm.ILStg = ILStg
                    MainForm.ILOff = ILOff
                    MsgBox("Übertragung erfolgreich.")
                End If

                ' Fertig und Abbruch des Kalibriervorganges
                MainForm.calibrate = False
                ' The form closes in every outcome of step 13, whether or not the transfer
                ' succeeded.
                Me.Close()
        End Select
    End Sub

End Class
End Namespace
