Friend Class PodLetterPrinter
    'Printing Methods Reference: 
    'MSDN Article, "BASIC:   Send a Text File to the Printer by Using Visual Basic .NET"
    'URL: http://msdn.microsoft.com/en-us/library/aa307473(v=VS.71).aspx

    Private WithEvents PrintDocument1 As New System.Drawing.Printing.PrintDocument

    Private logo As Image
    Private banner As Image


    Private Const strBanner As String = "ups_banner.gif"
    Private Const strLogo As String = "ups_logo.gif"

    Private bodyFont As Font
    Private fontSizeBody As Integer = 10
    Private fontNameBody As String = "Times New Roman"

    Private labelFont As Font


    ''' <summary>
    ''' Vertical unit per row. Fractional row steps scale with it; for example, 0.8 * 30 = 24
    ''' units.
    ''' </summary>
    Private LineInc As Integer = 30   'initialize the line increment (this can be adjusted to the font size)
    Private assignedPrinterName As String = "" 'initialized as empty but will hold the printer name
    Private PrintMutex As New System.Threading.Mutex()

    Private ResponseToPrint As SignatureTrackingResponse

    Sub New()

        ExtractInternalResource(strBanner, banner)
        ExtractInternalResource(strLogo, logo)

        labelFont = New Font(fontNameBody, fontSizeBody, FontStyle.Bold)
        bodyFont = New Font(fontNameBody, fontSizeBody)

    End Sub

    ''' <summary>
    ''' Sets the printer to assign.  If not assigned, the Print Method fails and an error is returned.
    ''' </summary>
    ''' <value>A string containing the Printer Name</value>
    ''' <remarks>Wrapper for PrintDocument.PrinterSettings.PrinterName property</remarks>
    Friend Property AssignedPrinter() As String
        Get
            Return assignedPrinterName
        End Get
        Set(ByVal value As String)
            ' Nothing leaves the previous name in place. A blank or whitespace value empties
            ' assignedPrinterName, so IsPrinterAssigned becomes False.
            If Not IsNothing(value) Then
                assignedPrinterName = value.Trim()
                If assignedPrinterName <> "" Then
                    ' PrinterSettings is only updated for a non-empty name. A blank value
                    ' leaves the earlier PrinterName in PrinterSettings, but printing is
                    ' refused because assignedPrinterName is empty.
                    Try
                        PrintDocument1.PrinterSettings.PrinterName = assignedPrinterName
                    Catch ex As NullReferenceException
                        ' Mono takes the name, then throws while loading the settings of a
                        ' printer that is not installed; IsValid is then False, as on Windows.
                    End Try
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Indicates if the Printer has been assigned to the Printing Component
    ''' </summary>
    ''' <value>TRUE if is is assigned, FALSE if not</value>
    ''' <remarks>If not assigned, Print Method fails and returns an error</remarks>
    Friend ReadOnly Property IsPrinterAssigned() As Boolean
        Get
            Return (assignedPrinterName <> "")
        End Get
    End Property


    ''' <summary>
    ''' Indicates if the assigned printer is valid
    ''' </summary>
    ''' <value>TRUE is valid, false if not</value>
    ''' <remarks>If not valid, Print Method fails and returns an error</remarks>
    Friend ReadOnly Property IsAssignedPrinterValid() As Boolean
        Get
            'Returns true if a printer is assigned and its name is the name of 
            'a printer installed on the system
            If (IsPrinterAssigned AndAlso PrintDocument1.PrinterSettings.IsValid) Then
                ' PrinterSettings.IsValid is True only when PrinterName names an installed
                ' printer.
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the name of the assigned printer
    ''' </summary>
    ''' <value>String containing the assigned printer name.</value>
    Public ReadOnly Property GetAssignedPrinterName() As String
        Get
            Return assignedPrinterName
        End Get
    End Property

    ''' <summary>
    ''' Retrieves the list of installed printers
    ''' </summary>
    ''' <returns>an array of strings, ordered in the order the printers were found</returns>
    ''' <remarks>If no printers were found, the returned array will be empty</remarks>
    Friend Function GetInstalledPrinters() As String()

        ' Retrieve Collection containing an entry for each installed printer.
        Dim objInstalledPrinters As System.Drawing.Printing.PrinterSettings.StringCollection

        objInstalledPrinters = System.Drawing.Printing.PrinterSettings.InstalledPrinters

        ' Create a string containing available printer names.
        Dim szPrinters As String() = Nothing
        ' Returns an empty array rather than Nothing, so callers can loop over the result
        ' without a check.
        If (objInstalledPrinters.Count = 0) Then Return New String() {}

        ReDim szPrinters(objInstalledPrinters.Count - 1)

        For iLoop As Integer = 0 To objInstalledPrinters.Count - 1
            szPrinters(iLoop) = objInstalledPrinters(iLoop)
        Next

        Return szPrinters
    End Function


    Private Overloads Function IsPackageValid(ByVal PackageToCheck As Package, ByRef errMsg As String) As Boolean
        ' Defaults to False, so every error branch returns False with errMsg set.
        IsPackageValid = False
        If IsNothing(PackageToCheck) Then
            errMsg = "INVALID PACKAGE IN UPS SIGNATURE TRACKING RESPONSE"
        ElseIf PackageToCheck.ProcessedViaServiceTool = False Then
            errMsg = "INVALID PACKAGE IN UPS SIGNATURE TRACKING RESPONSE"
        ElseIf PackageToCheck.ActivityInformation.StatusCode <> "D" Then
            errMsg = "PROOF OF DELIVERY LETTER CAN ONLY BE GENERATED FOR PACKAGES MARKED AS 'DELIVERED'"
        Else
            IsPackageValid = True
        End If
    End Function

    ''' <summary>
    ''' Indicates if the SignatureTrackingResponse contains valid PackagePOD data
    ''' </summary>
    ''' <param name="ResponseToCheck">.Net object of type SignatureTrackingResponse</param>
    ''' <param name="errMsg">String containing error message if response is invalid</param>
    ''' <returns>TRUE if the response is valid, FALSE if not</returns>
    Private Overloads Function IsPackageValid(ByVal ResponseToCheck As SignatureTrackingResponse, ByRef errMsg As String) As Boolean
        IsPackageValid = False
        If IsNothing(ResponseToCheck) Then
            errMsg = "INVALID UPS SIGNATURE TRACKING RESULT"
        ElseIf ResponseToCheck.TransactionSuccessful = False Then
            errMsg = "UPS SIGNATURE TRACKING RESULT WAS NOT SUCCESSFUL"
        ElseIf IsNothing(ResponseToCheck.PackageData) Then
            errMsg = "INVALID PACKAGE DATA IN UPS SIGNATURE TRACKING RESPONSE"
        Else
            ' Response-level checks pass; the package-level checks decide the result and the
            ' message.
            Return IsPackageValid(ResponseToCheck.PackageData, errMsg)
        End If
    End Function

    ''' <summary>
    ''' Interior sub used to draw the proof of delivery letter on a Graphics Object 
    ''' </summary>
    ''' <param name="ResponseToCheck">.Net object of type SignatureTrackingResponse</param>
    ''' <param name="g">.Net Graphics object with which to draw to</param>
    ''' <param name="leftMargin">float containing the left margin for drawing</param>
    ''' <param name="rightMargin">float containing the right margin for drawing</param>
    ''' <param name="topMargin">float containing the top margin for drawing</param>
    ''' <param name="bottomMargin">float containing the bottom margin for drawing</param>
    ''' <remarks>This method actually draws the requested information</remarks>
    Private Sub InternalDrawEpodImage(ByVal ResponseToCheck As SignatureTrackingResponse, _
                                  ByVal g As System.Drawing.Graphics, _
                                  ByVal leftMargin As Single, _
                                  ByVal rightMargin As Single, ByVal topMargin As Single, _
                                  ByVal bottomMargin As Single)

        Dim PackageToPrint As Package = ResponseToCheck.PackageData
        Dim strTemp As String = ""
        Dim iter As Integer = 0
        Dim stringw As New SizeF(0.0F, 0.0F)
        Dim lineCount As Double = 1.8
        Dim i As Integer
        Dim i2 As Integer

        'Draw UPS Logo and banner
        '///////////////////////////////////////////////////////////
        g.DrawImage(logo, leftMargin, topMargin, 43, 53)
        ' The banner sits 70 units right of the logo's left edge (the logo is 43 wide) and 26
        ' units down.
        g.DrawImage(banner, leftMargin + 70, topMargin + 26, 229, 11)

        g.DrawString("DELIVERY NOTIFICATION", labelFont, Brushes.Black, leftMargin, topMargin + 53 + 17)
        g.DrawString("Dear Customer,", bodyFont, Brushes.Black, leftMargin, CSng((topMargin + 53) + LineInc * lineCount))

        lineCount += 1
        g.DrawString("This is in response to your request for delivery information concerning the", bodyFont, Brushes.Black, leftMargin, CSng((topMargin + 53) + LineInc * lineCount))
        lineCount += 0.8
        g.DrawString("shipment listed below:", bodyFont, Brushes.Black, leftMargin, CSng((topMargin + 53) + LineInc * lineCount))
        lineCount += 1

        'Print Tracking Number label and value

        stringw = g.MeasureString("Tracking Number:", bodyFont)
        ' Labels are right-aligned to x = 0.4 * (right + left) and values start 10 units
        ' further right. For example, left 100 and right 750 give a label edge of 340 and
        ' values at 350.
        g.DrawString("Tracking Number:", bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 - stringw.Width, CSng((topMargin + 53) + LineInc * lineCount))
        g.DrawString(FormatUPSTrackingNumber(PackageToPrint.TrackingNumber), bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 + 10, CSng((topMargin + 53) + LineInc * lineCount))
        lineCount += 0.8

        'Print Reference Numbers label and values.  If none, do not display anything

        If (ResponseToCheck.ShipmentData.ReferenceNumbers.Length <> 0) OrElse (PackageToPrint.PackageReferenceNumbers.Length <> 0) Then
            stringw = g.MeasureString("Reference Number(s):", bodyFont)
            g.DrawString("Reference Number(s):", bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 - stringw.Width, CSng((topMargin + 53) + LineInc * lineCount))

            strTemp = ""
            For i = 0 To ResponseToCheck.ShipmentData.ReferenceNumbers.Length - 1
                If (strTemp = "") Then
                    strTemp = ResponseToCheck.ShipmentData.ReferenceNumbers(i).ReferenceNumberValue
                Else
                    strTemp = strTemp & ", " & ResponseToCheck.ShipmentData.ReferenceNumbers(i).ReferenceNumberValue
                End If

                'print two reference numbers per line
                If (iter Mod 2) = 1 Then
                    g.DrawString(strTemp, bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 + 10, CSng((topMargin + 53) + LineInc * lineCount))
                    lineCount += 0.8
                    strTemp = ""
                End If
                iter += 1
            Next

            For i2 = 0 To PackageToPrint.PackageReferenceNumbers.Length - 1
                If (strTemp = "") Then
                    strTemp = PackageToPrint.PackageReferenceNumbers(i2).ReferenceNumberValue
                Else
                    strTemp = strTemp & ", " & PackageToPrint.PackageReferenceNumbers(i2).ReferenceNumberValue
                End If

                'print two reference numbers per line
                If (iter Mod 2) = 1 Then
                    g.DrawString(strTemp, bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 + 10, CSng((topMargin + 53) + LineInc * lineCount))
                    lineCount += 0.8
                    strTemp = ""
                End If
                iter += 1
            Next

            ' Prints the odd value left over when the total count of references is odd.
            If (strTemp <> "") Then
                g.DrawString(strTemp, bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 + 10, CSng((topMargin + 53) + LineInc * lineCount))
                lineCount += 0.8
            End If

        End If

        'Service Type label and value

        stringw = g.MeasureString("Service Type:", bodyFont)
        g.DrawString("Service Type:", bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 - stringw.Width, CSng((topMargin + 53) + LineInc * lineCount))
        g.DrawString(ResponseToCheck.ShipmentData.ServiceDescription, bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 + 10, CSng((topMargin + 53) + LineInc * lineCount))

        lineCount += 0.8

        stringw = g.MeasureString("Package Weight:", bodyFont)
        g.DrawString("Package Weight:", bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 - stringw.Width, CSng((topMargin + 53) + LineInc * lineCount))
        If (PackageToPrint.Weight <> Decimal.Zero) Then
            g.DrawString(PackageToPrint.Weight & " " & PackageToPrint.WeightUnitOfMeasure, bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 + 10, CSng((topMargin + 53) + LineInc * lineCount))
        End If
        lineCount += 0.8

        stringw = g.MeasureString("Shipped or Billed on:", bodyFont)
        g.DrawString("Shipped or Billed on:", bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 - stringw.Width, CSng((topMargin + 53) + LineInc * lineCount))
        g.DrawString(FormatUPSDate(ResponseToCheck.ShipmentData.PickUpDate), bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 + 10, CSng((topMargin + 53) + LineInc * lineCount))
        lineCount += 0.8

        stringw = g.MeasureString("Delivered on:", bodyFont)
        g.DrawString("Delivered on:", bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 - stringw.Width, CSng((topMargin + 53) + LineInc * lineCount))
        g.DrawString(FormatUPSDate(PackageToPrint.ActivityInformation.ActivityDate, PackageToPrint.ActivityInformation.ActivityTime), bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 + 10, CSng((topMargin + 53) + LineInc * lineCount))

        'Print Delivered To: and address lines
        lineCount += 0.8

        stringw = g.MeasureString("Delivered to:", bodyFont)
        g.DrawString("Delivered to:", bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 - stringw.Width, CSng((topMargin + 53) + LineInc * lineCount))
        g.DrawString(PackageToPrint.ActivityInformation.AddressLine1, bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 + 10, CSng((topMargin + 53) + LineInc * lineCount))

        lineCount += 0.8
        ' In VB a string compared with "" treats Nothing as empty, so a Nothing address line
        ' is also skipped.
        If (PackageToPrint.ActivityInformation.AddressLine2 <> "") Then
            g.DrawString(PackageToPrint.ActivityInformation.AddressLine2, bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 + 10, CSng((topMargin + 53) + LineInc * lineCount))
            lineCount += 0.8
        End If

        If (PackageToPrint.ActivityInformation.AddressLine3 <> "") Then
            g.DrawString(PackageToPrint.ActivityInformation.AddressLine3, bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 + 10, CSng((topMargin + 53) + LineInc * lineCount))
            lineCount += 0.8
        End If

        g.DrawString(PackageToPrint.ActivityInformation.City & ", " & PackageToPrint.ActivityInformation.StateProvince & ", " & PackageToPrint.ActivityInformation.CountryCode & " " & PackageToPrint.ActivityInformation.PostalCode, bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 + 10, CSng((topMargin + 53) + LineInc * lineCount))
        lineCount += 0.8

        stringw = g.MeasureString("Signed by:", bodyFont)
        g.DrawString("Signed by:", bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 - stringw.Width, CSng((topMargin + 53) + LineInc * lineCount))
        ' Nothing or an empty name prints "N/A".
        If PackageToPrint.SignedForByName = "" Then
            g.DrawString("N/A", bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 + 10, CSng((topMargin + 53) + LineInc * lineCount))
            lineCount += 0.8
        Else
            g.DrawString(PackageToPrint.SignedForByName, bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 + 10, CSng((topMargin + 53) + LineInc * lineCount))
            lineCount += 0.8
        End If

        'If the package has a POD signature, draw the picture, else add
        'some extra spacing before the closing lines
        If (PackageToPrint.ProofOfDeliverySignatureImageFoundFlag = True) Then
            ' Centres the 416 x 94 signature between the margins. On the bitmap, (500 - 416) /
            ' 2 = 42.
            g.DrawImage(PackageToPrint.ProofOfDeliverySignatureImage, ((rightMargin + leftMargin) - 416) / 2, CSng((topMargin + 53) + LineInc * lineCount), 416, 94)
            ' 94 units of image height is about 3.1 rows at LineInc 30, so 3.4 rows leave a
            ' gap before the next row.
            lineCount += 3.4
        End If

        stringw = g.MeasureString("Location:", bodyFont)
        g.DrawString("Location:", bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 - stringw.Width, CSng((topMargin + 53) + LineInc * lineCount))
        If PackageToPrint.ActivityInformation.LocationDescription = "" Then
            g.DrawString("N/A", bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 + 10, CSng((topMargin + 53) + LineInc * lineCount))
            lineCount += 0.8
        Else
            g.DrawString(PackageToPrint.ActivityInformation.LocationDescription, bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 + 10, CSng((topMargin + 53) + LineInc * lineCount))
            lineCount += 0.8
        End If

        ' The amount line is only added when the COD value is non-zero. The COD label and the
        ' paid status print whenever CODFlag is set.
        If (PackageToPrint.CODInformation.CODFlag = True) Then
            stringw = g.MeasureString("COD:", bodyFont)
            g.DrawString("COD:", bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 - stringw.Width, CSng((topMargin + 53) + LineInc * lineCount))
            g.DrawString(PackageToPrint.CODInformation.PaidStatus, bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 + 10, CSng((topMargin + 53) + LineInc * lineCount))
            lineCount += 0.8
            If PackageToPrint.CODInformation.MonetaryValue <> Decimal.Zero Then
                g.DrawString(PackageToPrint.CODInformation.MonetaryValue & " " & PackageToPrint.CODInformation.CurrencyCode.ToString(), bodyFont, Brushes.Black, (rightMargin + leftMargin) * 0.4 + 10, CSng((topMargin + 53) + LineInc * lineCount))
                lineCount += 0.8
            End If
        End If
        ' With no signature image, a 0.6-row gap (18 units at LineInc 30) is added before the
        ' closing lines.
        If (PackageToPrint.ProofOfDeliverySignatureImageFoundFlag = False) Then lineCount += 0.6

        'Print Thank you and Sincerely lines
        g.DrawString("Thank you for giving us this opportunity to serve you.", bodyFont, Brushes.Black, leftMargin, CSng((topMargin + 53) + LineInc * lineCount))

        lineCount += 1.1
        g.DrawString("Sincerely,", bodyFont, Brushes.Black, leftMargin, CSng((topMargin + 53) + LineInc * lineCount))
        lineCount += 0.8
        g.DrawString("United Parcel Service", bodyFont, Brushes.Black, leftMargin, CSng((topMargin + 53) + LineInc * lineCount))

        lineCount += 1.1
        g.DrawString(GenerateDateWriteup(), bodyFont, Brushes.Black, leftMargin, CSng((topMargin + 53) + LineInc * lineCount))

    End Sub

    ''' <summary>
    ''' Generates the footer string at the bottom of the page
    ''' </summary>
    ''' <returns>String containing the footer text to be used on the printouts</returns>
    ''' <remarks>For the continental US time zones the local time is converted to Eastern time.
    ''' Other time zones show the local time with the zone name.</remarks>
    Private Function GenerateDateWriteup() As String
        Dim tzone As TimeZone = TimeZone.CurrentTimeZone()
        Dim now As DateTime = DateTime.Now()
        Dim delta As TimeSpan
        Dim zoneName As String = tzone.StandardName().Trim()
        Dim rInfo As System.Globalization.RegionInfo

        ' Matching is on the exact StandardName text of the current zone. Any name not listed
        ' here, and not Eastern, takes the local-time branch below.
        If (zoneName = "Pacific Standard Time") Then

            delta = New TimeSpan(3, 0, 0)
            now = now.Add(delta)

        ElseIf (zoneName = "Mountain Standard Time") Then

            delta = New TimeSpan(2, 0, 0)
            now = now.Add(delta)

        ElseIf (zoneName = "Central Standard Time") Then

            delta = New TimeSpan(1, 0, 0)
            now = now.Add(delta)

        ElseIf (zoneName <> "Eastern Standard Time") Then

            rInfo = System.Globalization.RegionInfo.CurrentRegion()
            ' Shows the unadjusted local time with the zone's standard name and the current
            ' region's ISO currency symbol. The month name comes from the current culture.
            GenerateDateWriteup = "Tracking results provided by UPS: " & Format(now, "MMM dd, yyyy hh:mm tt") & " - " & tzone.StandardName & " (" & rInfo.ISOCurrencySymbol & ")"
            Exit Function

        End If

        ' Pacific, Mountain, Central and Eastern all reach this line and are labelled Eastern
        ' Time. Only the first three are shifted.
        GenerateDateWriteup = "Tracking results provided by UPS: " & Format(now, "MMM dd, yyyy hh:mm tt") & " - Eastern Time (USA)"

    End Function

    ''' <summary>
    ''' Prints the proof of delivery letter for the SignatureTrackingResponse on the assigned printer
    ''' </summary>
    ''' <param name="ResponseToPrint">.Net object of type SignatureTrackingResponse</param>
    ''' <param name="errMsg">String containing error message if the response is not valid for printing</param>
    ''' <param name="servObj">Initialized LicenseManager object</param>
    ''' <returns>TRUE if the letter was sent to the printer, FALSE if not</returns>
    ''' <remarks>This includes checking that the package is marked as "Delivered" in the UPS signature tracking
    ''' response message and that the DLL has been unlocked</remarks>
    Friend Function PrintLetter(ByVal ResponseToPrint As SignatureTrackingResponse, ByRef errMsg As String, ByVal servObj As LicenseManager) As Boolean
        PrintLetter = False
        errMsg = ""

        ' Refreshed before IsDLLUnlocked is read, so the check uses the current licence state.
        servObj.RefreshLicenseState()

        ' Response checks run before the printer and licence checks. The first failure found
        ' sets errMsg.
        If (IsPackageValid(ResponseToPrint, errMsg) = True) Then

            If (IsPrinterAssigned = False) Then
                errMsg = "PRINTER IS NOT ASSIGNED"
            ElseIf (IsAssignedPrinterValid() = False) Then
                errMsg = "ASSIGNED PRINTER '" & assignedPrinterName & "' IS NOT VALID"
            ElseIf (servObj.IsDLLUnlocked = False) Then
                errMsg = "DLL HAS NOT BEEN UNLOCKED"
            Else
                ' Serialises use of the shared ResponseToPrint field and PrintDocument1.
                ' PrintDocument.Print raises PrintPage on the calling thread, so the page is
                ' drawn from this response before the mutex is released in Finally. A Mutex is
                ' owned by its thread, so WaitOne and ReleaseMutex must stay on the same
                ' thread.
                PrintMutex.WaitOne()

                ' Must be assigned before Print, because PrintDocument1_PrintPage reads this
                ' field and not the parameter.
                Me.ResponseToPrint = ResponseToPrint
                Try
                    'PrintDocument1.Print() prints the document; the page itself is
                    'drawn in the event handler PrintDocument1_PrintPage.
                    PrintDocument1.Print()
                    PrintLetter = True
                Catch excep2 As System.ComponentModel.Win32Exception
                    ' A Win32Exception from Print is reported as a printer communication
                    ' failure, with the PrinterName in use.
                    errMsg = "DOCUMENT FAILED TO PRINT: ERROR COMMUNICATING WITH PRINTER (" & PrintDocument1.PrinterSettings.PrinterName & ")"
                Catch excep As Exception
                    ' ToString includes the exception type and stack trace in errMsg.
                    errMsg = "DOCUMENT FAILED TO PRINT: " & excep.ToString
                Finally
                    PrintMutex.ReleaseMutex()
                End Try
            End If
        End If
    End Function

    ''' <summary>
    ''' Generates a bitmap of the proof of delivery letter
    ''' </summary>
    ''' <param name="ResponseToPrint">.Net object of type SignatureTrackingResponse</param>
    ''' <param name="errMsg">String containing error message if the response is not valid for printing</param>
    ''' <param name="servObj">Initialized LicenseManager object</param>
    ''' <param name="bmp">Bitmap that receives the letter</param>
    ''' <returns>TRUE if the generation was successful, FALSE if not</returns>
    ''' <remarks>After successful generation, bmp contains the letter</remarks>
    Friend Function RenderLetterBitmap(ByVal ResponseToPrint As SignatureTrackingResponse, ByRef errMsg As String, ByVal servObj As LicenseManager, ByRef bmp As Drawing.Bitmap) As Boolean
        Dim g As Drawing.Graphics
        Dim written As Boolean = False

        errMsg = ""

        ' The bitmap is created and cleared to white before validation. On a validation or
        ' licence failure, bmp is still returned as a blank white page.
        bmp = New Bitmap(500, 900)
        ' At 100 dpi one pixel equals the hundredth-of-an-inch unit that a printer Graphics
        ' uses by default. A 500 x 900 bitmap is therefore a 5 x 9 inch page drawn to the same
        ' scale as the printout.
        bmp.SetResolution(100, 100)

        g = Graphics.FromImage(bmp)

        g.Clear(Color.White)

        servObj.RefreshLicenseState()

        If (IsPackageValid(ResponseToPrint, errMsg) = True) Then

            If (servObj.IsDLLUnlocked = False) Then
                errMsg = "DLL HAS NOT BEEN UNLOCKED"
            Else
                Try
                    ' With margins 0 and 500 the label column ends at 0.4 * 500 = 200, and
                    ' values start at 210.
                    InternalDrawEpodImage(ResponseToPrint, g, 0.0F, 500.0F, 0.0F, 900.0F)
                    written = True
                Catch excep As Exception
                    ' Replaces a partly drawn bitmap with a new uncleared one, so a failed
                    ' render never returns half a letter.
                    g.Dispose()
                    bmp.Dispose()
                    bmp = New Bitmap(500, 900)
                    bmp.SetResolution(100, 100)
                    errMsg = "FAILED TO GENERATE BITMAP OF POD LETTER: " & excep.ToString
                End Try

            End If
        End If

        g.Dispose()
        Return written

    End Function


    ''' <summary>
    ''' Converts the dense UPS Date formats into 'readable' date layouts (Local Date string)
    ''' </summary>
    ''' <param name="strDateToConvert">string containing the date to operate on</param>
    ''' <param name="strActivityTime">optional string containing the time to operate on</param>
    ''' <returns>String containing the parsed, local date</returns>
    ''' <remarks>strDateToConvert is in the YYYYMMDD format, strActivityTime in the HHMMSS format.
    ''' Return string is in the format MMM dd, yyyy without a time, or MMM dd, yyyy hh:mm tt
    ''' with a time.  If the strings are wrong-sized or invalid, returns an empty string.</remarks>
    Private Function FormatUPSDate(ByVal strDateToConvert As String, Optional ByVal strActivityTime As String = "") As String
        Dim newDate As DateTime
        Dim ToStringReady As String

        ' A Nothing date returns "" before Length is read.
        If IsNothing(strDateToConvert) Then Return ""
        If strDateToConvert.Length <> 8 Then Return ""
        ' In VB, Nothing <> "" is False, so a Nothing time is treated as no time and only the
        ' date is formatted.
        If strActivityTime <> "" AndAlso strActivityTime.Length <> 6 Then Return ""

        Try
            If strActivityTime = "" Then
                newDate = New DateTime(CInt(strDateToConvert.Substring(0, 4)), CInt(strDateToConvert.Substring(4, 2)), CInt(strDateToConvert.Substring(6, 2)))
                'If you aren't passing a time string, return the date without the time
                ToStringReady = Format(newDate, "MMM dd, yyyy")
            Else
                ' Seconds are dropped. For example, a time of "143005" formats as 02:30 PM.
                newDate = New DateTime(CInt(strDateToConvert.Substring(0, 4)), CInt(strDateToConvert.Substring(4, 2)), CInt(strDateToConvert.Substring(6, 2)), CInt(strActivityTime.Substring(0, 2)), CInt(strActivityTime.Substring(2, 2)), 0)
                'Return the properly formatted date and time string based on the dates and times coming back in UPS Tracking Responses
                ToStringReady = Format(newDate, "MMM dd, yyyy hh:mm tt")
            End If

        Catch
            ToStringReady = ""
        End Try

        Return ToStringReady

    End Function

    Friend ReadOnly Property UPSBannerImage() As Image
        Get
            ' Returns a copy, so callers can change or dispose it without affecting the banner
            ' used for drawing.
            Return CType(banner.Clone(), System.Drawing.Image)
        End Get
    End Property


    Friend ReadOnly Property UPSLogoImage() As Image
        Get
            ' Returns a copy, so callers can change or dispose it without affecting the logo
            ' used for drawing.
            Return CType(logo.Clone(), System.Drawing.Image)
        End Get
    End Property

    ''' <summary>
    ''' Converts a UPS raw tracking number to a formatted tracking number
    ''' </summary>
    ''' <param name="strTrackingNumberToConvert">String containing the raw tracking number</param>
    ''' <returns>String containing the properly formatted UPS tracking number</returns>
    ''' <remarks>A raw tracking number that is not 18 characters long is returned unchanged</remarks>
    Private Function FormatUPSTrackingNumber(ByVal strTrackingNumberToConvert As String) As String


        ' Handles Nothing first, so Length is never read on a missing value.
        FormatUPSTrackingNumber = ""
        If (IsNothing(strTrackingNumberToConvert)) Then Return ""

        'If the length of the string is 18 characters, format it to the standard UPS Tracking Number Style
        If (strTrackingNumberToConvert.Length = 18) Then
            FormatUPSTrackingNumber = strTrackingNumberToConvert.Substring(0, 2) & " "
            FormatUPSTrackingNumber &= strTrackingNumberToConvert.Substring(2, 3) & " "
            FormatUPSTrackingNumber &= strTrackingNumberToConvert.Substring(5, 3) & " "
            FormatUPSTrackingNumber &= strTrackingNumberToConvert.Substring(8, 2) & " "
            FormatUPSTrackingNumber &= strTrackingNumberToConvert.Substring(10, 4) & " "
            FormatUPSTrackingNumber &= strTrackingNumberToConvert.Substring(14, 3) & " "
            FormatUPSTrackingNumber &= strTrackingNumberToConvert.Substring(17, 1)
        Else

            'Any other length (e.g. a number with leading zeroes) is returned unformatted
            Return strTrackingNumberToConvert

        End If

        Return FormatUPSTrackingNumber
    End Function

    ''' <summary>
    ''' Reads the Embedded Resource and extracts the requested image
    ''' </summary>
    ''' <param name="objName">String containing the name of the requested image</param>
    ''' <param name="TargetImage">.Net Image object containing the extracted image</param>
    ''' <remarks>On completion, TargetImage parameter will contain the requested image</remarks>
    Private Sub ExtractInternalResource(ByVal objName As String, ByRef TargetImage As Image)
        Dim thisAssembly As System.Reflection.Assembly
        Dim stemp As System.IO.Stream
        Dim EXENameSpace As String = ""


        EXENameSpace = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
        thisAssembly = System.Reflection.Assembly.GetExecutingAssembly
        ' The manifest resource name is the assembly name, a dot, then the file name. If no
        ' such resource exists, GetManifestResourceStream returns Nothing and FromStream
        ' throws, so the constructor fails.
        stemp = thisAssembly.GetManifestResourceStream(EXENameSpace & "." & objName)
        ' Image.FromStream needs the stream to stay open for the image's whole lifetime, so
        ' stemp must not be closed while the image is still in use.
        TargetImage = System.Drawing.Image.FromStream(stemp)
    End Sub

    ''' <summary>
    ''' Responsible for drawing the page of the printed proof of delivery letter
    ''' </summary>
    ''' <param name="sender">.Net object containing the class that called this function</param>
    ''' <param name="e">.Net object containing the Graphics, boundaries, and information about the page to be printed</param>
    ''' <remarks>Called by the PrintDocument object during the printing process.  When 
    ''' all pages have been printed, on returning from this Sub the print operation is terminated.</remarks>
    Private Sub PrintDocument1_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage
        ' Draws one page only. HasMorePages is never set, so it stays False and the print job
        ' ends after this page. ResponseToPrint must already be set by PrintLetter before
        ' Print is called.
        InternalDrawEpodImage(ResponseToPrint, e.Graphics, e.MarginBounds.Left, e.MarginBounds.Right, e.MarginBounds.Top, e.MarginBounds.Bottom)
    End Sub

End Class
