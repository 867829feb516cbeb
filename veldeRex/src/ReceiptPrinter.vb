''' <summary>
''' Builds receipts as text commands for a serial line printer and writes them through a
''' NETCFDevelopersReference.Comm port. PrintReceipt opens the port and sends the journal-media and
''' font commands. It then calls the private Print helpers in a fixed order (header, items,
''' subtotal, tax, total, optional balance, item count, resident line, optional signature) and
''' closes the port. Every helper writes straight to the shared _comport and never opens or closes
''' it. Horizontal placement is given in character columns, and SetPosition and RightAlign turn
''' columns into dot positions by multiplying by CHARACTER_WIDTH.
''' </summary>
Public Class ReceiptPrinter
    ''' <summary>
    ''' Each constant is a command prefix. The builders below append the arguments and a CRLF, so
    ''' every command goes out on its own line ahead of the text it affects.
    ''' </summary>
    Private Const SET_X_POSITION As String = "! U1 X "
    Private Const SET_SPACING As String = "! U1 SETSP "
    Private Const SET_JOURNAL_MEDIA As String = "! U1 JOURNAL"
    Private Const SET_BOLD As String = "! U1 SETBOLD "
    Private Const BARCODE As String = "! U1 B "
    Private Const BARCODE_TEXT As String = "! U1 BT "
    Private Const BARCODE_TEXT_OFF As String = "! U1 BT OFF"
    Private Const SET_RESIDENT_FONT As String = "! U1 SETLP "

    ''' <summary>
    ''' Font number, size and height that SetFont sends at the start of every receipt and every test
    ''' print.
    ''' </summary>
    Private Const FONT_NUMBER As Integer = 0
    Private Const FONT_SIZE As Integer = 2
    Private Const FONT_HEIGHT As Integer = 18
    ''' <summary>
    ''' Dots per character column. SetPosition, RightAlign and Center use it to turn a column into
    ''' an X position; for example, column 12 becomes X 96.
    ''' </summary>
    Private Const CHARACTER_WIDTH As Integer = 8

    Private _comport As NETCFDevelopersReference.Comm
    ''' <summary>
    ''' Printable columns run from 3 to 53. Amounts right-aligned at 53 end on the right border, and
    ''' Center's midpoint of 28 lies halfway between the two borders.
    ''' </summary>
    Private Const LEFT_BORDER_POSITION As Integer = 3
    Private Const RIGHT_BORDER_POSITION As Integer = 53

    Private Const BALANCE_POSITION As Integer = 38

    Private Const DATE_POSITION As Integer = 5
    Private Const RECEIPT_NUMBER_POSITION As Integer = 5

    Private Const ITEM_DESCRIPTION_POSITION As Integer = 12
    ''' <summary>
    ''' Column 54 is one past the right border, so the taxable T lands just after a right-aligned
    ''' amount.
    ''' </summary>
    Private Const TAXABLE_MARKER_POSITION As Integer = 54

    Private Const TOTAL_LINE_SPACING As Integer = 6

    Private Const BALANCE_LINE_POSITION As Integer = 2

    Private Const RESIDENT_LINE_POSITION As Integer = 4

    ''' <summary>
    ''' Eight dashes starting at column 46 fill columns 46 to 53, which puts the rule directly above
    ''' amounts that end on the right border.
    ''' </summary>
    Private Const SUBTOTAL_DIVIDER_POSITION As Integer = 46

    Public Sub New()
        ' The port is created for the configured printer but not opened; PrintReceipt opens and
        ' closes it around each receipt.
        _comport = New NETCFDevelopersReference.Comm(Globals.Options.CurrentPrinter, 19600, "None", 8, 1)
    End Sub

    ''' <summary>
    ''' Uses its own Comm on the given port instead of _comport, so a port other than the configured
    ''' printer can be tried. Failures show a message box instead of returning a status.
    ''' </summary>
    Public Function TestPrint(ByVal Port As String, ByVal Name As String)
        Dim Comm As NETCFDevelopersReference.Comm = New NETCFDevelopersReference.Comm(Port, 19600, "None", 8, 1)
        Try
            Comm.PortOpen = True
            If Comm.PortOpen Then

                Comm.Output(SET_JOURNAL_MEDIA & vbCrLf & SetFont(FONT_NUMBER, FONT_SIZE, FONT_HEIGHT))

                Comm.Output("     Your printer works!" & vbCrLf)

                Comm.Output(" " & vbCrLf)

                Comm.Output(" " & vbCrLf)

                Comm.PortOpen = False

            Else
                MessageBox.Show("Could not open port BSP" & Port & ".", "Port Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            End If

        Catch ex As Exception
            Comm.PortOpen = False
            MessageBox.Show("Failed to print to printer " & Name & " on port BSP" & Port & ".", "Print Failed", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

        End Try
    End Function

    ''' <summary>
    ''' Returns True only after every section has been sent. It returns False when the port will not
    ''' open or when any helper throws. The amounts are printed exactly as passed, with two
    ''' decimals.
    ''' </summary>
    Public Function PrintReceipt(ByVal SiteName As String, ByVal sDateTime As String, _
                                 ByVal UserName As String, ByVal ReceiptNumber As String, ByVal HHCode As String, _
                                 ByVal items() As ReceiptItem, ByVal TotalQuantity As Integer, ByVal TaxRate As Single, _
                                 ByVal TotalTax As Single, ByVal SubTotal As Single, _
                                 ByVal Total As Single, ByVal FirstName As String, _
                                 ByVal LastName As String, ByVal IdNumber As String, _
                                 ByVal BegBal As Single, ByVal EndBal As Single, _
                                  Optional ByVal BalancePrint As Boolean = True) As Boolean

        Dim item As ReceiptItem
        Dim y As Integer

        Try
            ' Opening the port sits inside the outer Try, so an exception from the open returns
            ' False instead of propagating to the caller.
            _comport.PortOpen = True

            If _comport.PortOpen Then

                ' Sent once per receipt before any text, so every following line prints in this
                ' font.
                _comport.Output(SET_JOURNAL_MEDIA & vbCrLf & SetFont(FONT_NUMBER, FONT_SIZE, FONT_HEIGHT))

                ' The inner Try closes the port when a failure happens partway through, so a
                ' half-printed receipt still releases the port before False is returned.
                Try
                    PrintCRLF()
                    PrintSiteName(SiteName)
                    PrintDateLine(sDateTime, UserName, HHCode)
                    PrintReceiptLine(ReceiptNumber)

                    ' Items are walked by index. An empty array prints no item lines; a Nothing
                    ' array throws into the inner Catch and the method returns False.
                    For y = 0 To items.Length - 1 'Print every item
                        item = items(y)
                        PrintItem(item)
                    Next

                    PrintSubtotal(SubTotal)

                    PrintTax(TotalTax, TaxRate)

                    PrintTotal(Total)

                    ' The beginning and ending balance lines appear only when the caller leaves
                    ' BalancePrint at True.
                    If BalancePrint = True Then
                        PrintBalance(BegBal, EndBal)
                    End If

                    PrintTotalItems(TotalQuantity)

                    PrintResident(IdNumber, FirstName, LastName)

                    ' A global option decides whether the message and signature line are printed.
                    If Globals.Options.ReceiptSignature Then PrintSignatureLine()

                    PrintCRLF()

                    _comport.PortOpen = False
                    Return (True)

                Catch ex As Exception
                    _comport.PortOpen = False
                    Return (False)
                End Try

            Else

                Return (False)

            End If

        Catch ex As Exception
            Return (False)
        End Try

    End Function

    Private Sub PrintSiteName(ByVal SiteName As String)
        ' The CRLF is added after centering, so only the site name's own length decides its
        ' column. The date and receipt lines instead centre text that already contains the CRLF.
        SiteName = Center(SiteName) & vbCrLf
        _comport.Output(SiteName)
    End Sub

    Private Sub PrintDateLine(ByVal sDate As String, ByVal Username As String, ByVal HHCode As String)
        ' Username and HHCode are trimmed but sDate is not. The joined text is centred with its
        ' CRLF, so the two line-break characters count toward the length.
        sDate = Center(sDate & " " & Username.Trim() & " " & HHCode.Trim() & vbCrLf)
        _comport.Output(sDate)
    End Sub

    Private Sub PrintReceiptLine(ByVal ReceiptNumber As String)
        ReceiptNumber = Center("Receipt Number: " & ReceiptNumber.Trim() & vbCrLf)
        _comport.Output(ReceiptNumber)
    End Sub

    Private Sub PrintItem(ByVal Item As ReceiptItem)
        Dim PrintString As String
        If Item.Qty = 1 Then
            PrintString = SetPosition(ITEM_DESCRIPTION_POSITION) & Item.ItemName & RightAlign(RIGHT_BORDER_POSITION, FormatNumber(Item.Price, 2, TriState.True))
        Else
            PrintString = SetPosition(LEFT_BORDER_POSITION) & Item.Qty & "@" & FormatNumber(Item.Price, 2) & SetPosition(ITEM_DESCRIPTION_POSITION) & Item.ItemName & _
            RightAlign(RIGHT_BORDER_POSITION, FormatNumber(Item.Price * Item.Qty, 2, TriState.True))
        End If

        ' The T goes at column 54, right after the amount; non-taxable lines end right after the
        ' amount.
        If Item.Taxable Then
            PrintString = PrintString & SetPosition(TAXABLE_MARKER_POSITION) & "T" & vbCrLf
        Else
            PrintString = PrintString & vbCrLf
        End If

        _comport.Output(PrintString)
    End Sub

    Private Sub PrintTax(ByVal TotalTax As Single, ByVal TaxRate As Single)
        Dim PrintString As String

        ' The rate is printed with four decimals and not converted, so a TaxRate of 0.0825 appears
        ' as "Tax @ 0.0825".
        PrintString = SetPosition(LEFT_BORDER_POSITION) & "Tax @ " & FormatNumber(TaxRate, 4, TriState.True) & _
                                  RightAlign(RIGHT_BORDER_POSITION, FormatNumber(TotalTax, 2, TriState.True)) & vbCrLf

        _comport.Output(PrintString)
    End Sub

    Private Sub PrintSubtotal(ByVal Subtotal As Single)
        Dim PrintString As String
        PrintString = SetPosition(LEFT_BORDER_POSITION) & "Subtotal" & RightAlign(RIGHT_BORDER_POSITION, FormatNumber(Subtotal, 2, TriState.True)) & vbCrLf

        ' The dash rule is sent before the subtotal line so that it sits under the last item
        ' amount.
        _comport.Output(SetPosition(SUBTOTAL_DIVIDER_POSITION) & "--------" & vbCrLf)
        _comport.Output(PrintString)
    End Sub

    Private Sub PrintTotal(ByVal Total As Single)
        Dim PrintString As String
        ' Spacing 6 is set before the label and bold 1 just before the amount. Both are reset to 0
        ' at the end of the same line, so later lines print normally. This amount is right-aligned
        ' at column 51, not 53.
        PrintString = SetPosition(LEFT_BORDER_POSITION) & _
                      SetSpacing(TOTAL_LINE_SPACING) & _
                       "*** TOTAL ***" & _
                       SetBold(1) & _
                       RightAlign(51, FormatNumber(Total, 2, TriState.True)) & SetSpacing(0) & SetBold(0) & vbCrLf

        _comport.Output(PrintString)

    End Sub

    Private Sub PrintBalance(ByVal BeginningBal As Single, ByVal EndingBal As Single)
        Dim PrintString As String
        ' Both balance labels start at column 2, and both amounts end at column 38.
        PrintString = SetPosition(BALANCE_LINE_POSITION) & _
                       "*** BEG BAL ***" & _
                       RightAlign(BALANCE_POSITION, FormatNumber(BeginningBal, 2, TriState.True)) & vbCrLf & _
                       SetPosition(BALANCE_LINE_POSITION) & _
                       "*** END BAL ***" & _
                       RightAlign(BALANCE_POSITION, FormatNumber(EndingBal, 2, TriState.True)) & vbCrLf

        _comport.Output(PrintString)

    End Sub

    Private Sub PrintTotalItems(ByVal iTotalQty As Integer)
        Dim PrintString As String = SetPosition(LEFT_BORDER_POSITION) & _
                       "TOTAL NUMBER OF ITEMS SOLD = " & iTotalQty & vbCrLf

        _comport.Output(PrintString)
    End Sub

    Private Sub PrintResident(ByVal IdNumber As String, ByVal FirstName As String, ByVal LastName As String)
        Dim ResidentName As String
        ' Prints IdNumber, then LastName, a comma and FirstName, starting at column 4.
        ResidentName = SetPosition(RESIDENT_LINE_POSITION) & IdNumber & " " & LastName & ", " & FirstName & vbCrLf

        _comport.Output(ResidentName)

    End Sub

    Private Sub PrintCRLF()
        _comport.Output(vbCrLf)
    End Sub

    Private Function RightAlign(ByVal Position As Integer, ByVal InputText As String) As String

        ' Moves X to the column minus the text's width in dots, so the text ends at that column.
        ' RightAlign(53, "12.50") sends X 424 - 40 = 384 and then the text. The arithmetic is done
        ' before the & joins because * and - bind tighter than &.
        RightAlign = SET_X_POSITION & Position * CHARACTER_WIDTH - (CHARACTER_WIDTH * InputText.Length) & vbCrLf & InputText
        Return RightAlign
    End Function

    Private Function SetPosition(ByVal Position As Integer) As String
        SetPosition = SET_X_POSITION & CInt(Position * CHARACTER_WIDTH) & vbCrLf
        Return SetPosition
    End Function

    Private Function SetSpacing(ByVal Spacing As Integer) As String
        SetSpacing = SET_SPACING & Spacing & vbCrLf
        Return SetSpacing
    End Function

    Private Function SetFont(ByVal Font As Integer, ByVal FontSize As Integer, ByVal FontHeight As Integer) As String
        SetFont = SET_RESIDENT_FONT & Font & " " & FontSize & " " & FontHeight & vbCrLf
        Return SetFont
    End Function

    ''' <summary>
    ''' PrintTotal passes 1 to turn bold on and 0 to turn it off; values above 5 are sent as 5.
    ''' </summary>
    Private Function SetBold(ByVal value As Integer) As String
        SetBold = SET_BOLD

        If value <= 5 Then
            SetBold = SetBold & value & vbCrLf
        ElseIf value < 0 Then
            SetBold = SetBold & 0 & vbCrLf
        Else
            SetBold = SetBold & 5 & vbCrLf
        End If

        Return SetBold
    End Function

    Private Function Center(ByVal InputString As String) As String
        ' Half the text length is subtracted from the midpoint column 28. A 20-character text
        ' gives column 18, which is X 144. CInt rounds a half to the even number, so 28 - 4.5
        ' becomes 24. Texts of 58 or more characters give a negative column.
        Center = SetPosition(CInt(28 - (InputString.Length / 2))) & InputString
        Return Center
    End Function

    Public Sub PrintBarcode(ByVal Symbology As String, ByVal Width As Integer, ByVal Ratio As Single, ByVal height As Integer, ByVal Position As Integer, ByVal Data As String)
        Dim PrintString As String
        ' The arguments are space-separated in this order, with a literal 0 always sent between
        ' Position and Data. Like the other helpers, it writes to _comport without opening it.
        PrintString = BARCODE & Symbology & " " & Width & " " & Ratio & " " & height & " " & Position & " " & "0 " & Data & vbCrLf
        _comport.Output(PrintString)
    End Sub

    Public Sub BarcodeText(ByVal Font As Integer, ByVal Size As Integer, ByVal DistanceFromBarcode As Integer)
        Dim PrintString As String
        ' Switches on the text printed with a barcode, using the given font, size and distance;
        ' BarcodeTextDisable sends the matching off command.
        PrintString = BARCODE_TEXT & Font & " " & Size & " " & DistanceFromBarcode & vbCrLf
        _comport.Output(PrintString)
    End Sub

    Public Sub BarcodeTextDisable()
        Dim PrintString As String
        PrintString = BARCODE_TEXT_OFF & vbCrLf
        _comport.Output(PrintString)
    End Sub

    Public Sub PrintSignatureLine()
        Dim sSigPrintString As String
        ' The configured message is split into chunks, each printed at the left border, followed
        ' by a blank area and an underline for a signature.
        Dim sMessage As String = Globals.Options.ReceiptMessage

        Dim lines As New List(Of String)
        Dim lineLength As Integer = 0

        ' A chunk is emitted whenever i is a positive multiple of 40, and the remainder is emitted
        ' at the last character. A 90-character message gives chunks of 41, 40 and 9 characters,
        ' because the first chunk covers indexes 0 to 40. An empty message gives no chunks, only
        ' the underline.
        For i = 0 To sMessage.Length - 1
            lineLength += 1
            If i > 0 AndAlso i Mod 40 = 0 Then
                lines.Add(sMessage.Substring(i - lineLength + 1, lineLength))
                lineLength = 0
            ElseIf i = sMessage.Length - 1 Then
                lines.Add(sMessage.Substring(i - lineLength + 1, lineLength))
            End If

        Next

        For Each str As String In lines
            ' sSigPrintString starts as Nothing, and += treats that as an empty string on the
            ' first append.
            sSigPrintString += SetPosition(LEFT_BORDER_POSITION)
            sSigPrintString += str
            sSigPrintString += vbCrLf
        Next
        'Print signature line
        sSigPrintString += vbCrLf
        ' Together with the CRLF ending the last chunk, these two breaks leave two blank lines
        ' above the underline.
        sSigPrintString += vbCrLf
        sSigPrintString += SetPosition(LEFT_BORDER_POSITION)
        sSigPrintString += "___________________________________________"
        sSigPrintString += vbCrLf
        sSigPrintString += vbCrLf
        ' The whole message and the signature block go out in a single Output call.
        _comport.Output(sSigPrintString)



    End Sub

End Class
