' Exposes the application's settings as typed properties, each mapped to one named key. Getters
' read the key through Reg.GetSettingDB against Db, passing a literal string with the key. Setters
' write the same key twice, first through Reg to Db and then through BackupReg to TxnBackupDb, so
' the second store mirrors the first but is never read here. Two read-only properties instead scan
' a colon-separated config.ini file, and two others look printers up with SQL against a Printers
' table. Integer and Boolean properties convert between stored text and their type with CInt,
' CBool and CStr.
Imports Microsoft.VisualBasic
Imports System
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Instances hold no fields of their own. Every value lives in the stores, so separate instances
''' see the same settings.
''' </summary>
Public Class UserOptions

    ''' <summary>
    ''' CStr on a Boolean writes "True" or "False", which CBool reads back. Stored text that is
    ''' neither and is not numeric makes the getter throw InvalidCastException.
    ''' </summary>
    Public Property UseTCPConnection() As Boolean
        Get
            Return CBool(Reg.GetSettingDB("UseTCPConnection", "False", Db, True))
        End Get
        Set(ByVal value As Boolean)
            ' The Db write comes first, and every setter in this class keeps that order. If it
            ' throws, the backup copy is not written and the two stores differ.
            Reg.SaveSettingDB("UseTCPConnection", CStr(value), 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("UseTCPConnection", CStr(value), 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    Public Property SQLServerName() As String
        Get
            Return Reg.GetSettingDB("SQLServerName", "", Db, True)
        End Get
        Set(ByVal Value As String)
            Reg.SaveSettingDB("SQLServerName", Value, 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("SQLServerName", Value, 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    Public Property LockdownDB() As String
        Get
            ' Kept as a string. The file-based LockdownDBFile reads a key of the same name, but
            ' nothing here copies one into the other.
            Return Reg.GetSettingDB("LockdownDB", "-1", Db, True)
        End Get
        Set(ByVal Value As String)
            Reg.SaveSettingDB("LockdownDB", Value, 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("LockdownDB", Value, 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    Public Property LockdownDBName() As String
        Get
            Return Reg.GetSettingDB("LockdownDBName", "Not Set", Db, True)
        End Get
        Set(ByVal Value As String)
            Reg.SaveSettingDB("LockdownDBName", Value, 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("LockdownDBName", Value, 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    Public Property CurrentReceiptNumber() As Integer
        Get
            ' Example: a stored "41" reads back as 41, and assigning 42 writes "42" to both
            ' stores. Nothing here advances the number, so callers must read it, increment it and
            ' write it back.
            Return CInt(Reg.GetSettingDB("CurrentReceiptNumber", "1", Db, True))
        End Get
        Set(ByVal value As Integer)
            Reg.SaveSettingDB("CurrentReceiptNumber", CStr(value), 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("CurrentReceiptNumber", CStr(value), 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    Public ReadOnly Property SQLServerNameFile() As String
        Get
            ' Reads the fixed path line by line, splits each line on colons, compares the first
            ' piece exactly with the key, and returns the second piece. Example:
            ' "SQLServerName:SRV01" gives "SRV01", "SQLServerName: SRV01" keeps the leading space,
            ' and "SQLServerName:SRV01:1433" drops ":1433". The first matching line wins, and a
            ' missing file gives an empty string.
            If System.IO.File.Exists("\flash disk\config.ini") Then
                Dim objReader As New System.IO.StreamReader("\flash disk\config.ini")
                Dim sLine As String = ""
                Dim arrSplit() As String
                Do While objReader.Peek() <> -1
                    sLine = objReader.ReadLine()
                    arrSplit = sLine.Split(":")
                    ' A matching line must contain a colon. Otherwise arrSplit has one element and
                    ' arrSplit(1) throws IndexOutOfRangeException.
                    If arrSplit(0) = "SQLServerName" Then
                        ' The reader is closed here because Return leaves the loop and skips the
                        ' Close after it.
                        objReader.Close()
                        Return arrSplit(1)
                    End If
                Loop
                objReader.Close()
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same scan as SQLServerNameFile, but for the LockdownDB key. The two do not share code, so a
    ''' change to the file format must be made in both.
    ''' </summary>
    Public ReadOnly Property LockdownDBFile() As String
        Get
            If System.IO.File.Exists("\flash disk\config.ini") Then
                Dim objReader As New System.IO.StreamReader("\flash disk\config.ini")
                Dim sLine As String = ""
                Dim arrSplit() As String
                Do While objReader.Peek() <> -1
                    sLine = objReader.ReadLine()
                    arrSplit = sLine.Split(":")
                    If arrSplit(0) = "LockdownDB" Then
                        objReader.Close()
                        Return arrSplit(1)
                    End If
                Loop
                objReader.Close()
            Else
                Return ""
            End If
        End Get
    End Property
    Public Property RemoveBarcode() As String
        Get
            ' The barcode properties (Remove, Finalize, Print, OrderCancel, TokenRefund) pass an
            ' empty string with the key and accept any text on write, with no validation.
            Return Reg.GetSettingDB("RemoveBarcode", "", Db, True)
        End Get
        Set(ByVal Value As String)
            Reg.SaveSettingDB("RemoveBarcode", Value, 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("RemoveBarcode", Value, 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    Public Property FinalizeBarcode() As String
        Get
            Return Reg.GetSettingDB("FinalizeBarcode", "", Db, True)
        End Get
        Set(ByVal Value As String)
            Reg.SaveSettingDB("FinalizeBarcode", Value, 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("FinalizeBarcode", Value, 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    Public Property HandheldCode() As String
        Get
            Return Reg.GetSettingDB("HandheldCode", "Not Set", Db, True)
        End Get
        Set(ByVal Value As String)
            ' Validation runs before either write, so a rejected value leaves both stores
            ' unchanged. Whitespace-only input counts as blank. IsNumeric accepts forms such as
            ' "0042", which are stored exactly as given, not normalized. A Nothing value throws
            ' NullReferenceException at Trim.
            If Value.Trim.Length < 1 Then
                Throw New ArgumentException("Handheld Code cannot be blank.")
            ElseIf Not IsNumeric(Value) Then
                Throw New ArgumentException("Handheld Code must be numeric.")
            End If
            Reg.SaveSettingDB("HandheldCode", Value, 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("HandheldCode", Value, 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    'Added June 2, 2008: percentage and minute count from MidNight.
    Public Property ScreenBrightness() As String
        Get
            ' The value is String-typed although it holds numbers. No parsing happens here, so a
            ' non-numeric write is stored and only fails where a caller converts it.
            Return Reg.GetSettingDB("ScreenBrightness", "80", Db, True)
        End Get
        Set(ByVal Value As String)
            Reg.SaveSettingDB("ScreenBrightness", Value, 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("ScreenBrightness", Value, 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    'Added August 30, 2009: WindowsCE 6.0 auto disables wireless card - need to re-enable it.
    Public Property AutoWirelessDisable() As String
        Get
            ' Like the other string settings, any text is stored. "1" is the literal passed with
            ' the key, and the meaning of other values lies with the callers.
            Return Reg.GetSettingDB("AutoWirelessDisable", "1", Db, True)
        End Get
        Set(ByVal Value As String)
            Reg.SaveSettingDB("AutoWirelessDisable", Value, 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("AutoWirelessDisable", Value, 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    'Added August 12, 2008. Determines how long to keep standard transactions before optimization.
    Public Property TransactionKeepThreshold() As String
        Get
            ' Returned as text such as "30"; the caller applies it.
            Return Reg.GetSettingDB("TransactionKeepThreshold", "30", Db, True)
        End Get
        Set(ByVal Value As String)
            Reg.SaveSettingDB("TransactionKeepThreshold", Value, 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("TransactionKeepThreshold", Value, 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    Public Property PrintBarcode() As String
        Get
            Return Reg.GetSettingDB("PrintBarcode", "", Db, True)
        End Get
        Set(ByVal Value As String)
            Reg.SaveSettingDB("PrintBarcode", Value, 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("PrintBarcode", Value, 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    Public Property OrderCancelBarcode() As String
        Get
            Return Reg.GetSettingDB("OrderCancelBarcode", "", Db, True)
        End Get
        Set(ByVal Value As String)
            Reg.SaveSettingDB("OrderCancelBarcode", Value, 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("OrderCancelBarcode", Value, 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    Public Property TokenRefundBarcode() As String
        Get
            Return Reg.GetSettingDB("TokenRefundBarcode", "", Db, True)
        End Get
        Set(ByVal Value As String)
            Reg.SaveSettingDB("TokenRefundBarcode", Value, 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("TokenRefundBarcode", Value, 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    Public Property TokenRefundAmount() As String
        Get
            ' Another amount kept as a String, with "5" passed alongside the key. Callers convert
            ' it themselves.
            Return Reg.GetSettingDB("TokenRefundAmount", "5", Db, True)
        End Get
        Set(ByVal Value As String)
            Reg.SaveSettingDB("TokenRefundAmount", Value, 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("TokenRefundAmount", Value, 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    Public Property WirelessWaitTime() As String
        Get
            Return Reg.GetSettingDB("WirelessWaitTime", "8", Db, True)
        End Get
        Set(ByVal Value As String)
            Reg.SaveSettingDB("WirelessWaitTime", Value, 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("WirelessWaitTime", Value, 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    'Suggest Sync - Added July 30, 2009, Trac Ticket #74
    Public Property SuggestSyncTime() As String
        Get
            ' SuggestSyncTime and RequireSyncTime are independent keys. Nothing here keeps one
            ' below the other, so any ordering between them must be enforced by callers.
            Return Reg.GetSettingDB("SuggestSyncTime", "1", Db, True)
        End Get
        Set(ByVal Value As String)
            Reg.SaveSettingDB("SuggestSyncTime", Value, 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("SuggestSyncTime", Value, 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    'Suggest Sync - Added July 30, 2009, Trac Ticket #74
    Public Property RequireSyncTime() As String
        Get
            Return Reg.GetSettingDB("RequireSyncTime", "6", Db, True)
        End Get
        Set(ByVal Value As String)
            Reg.SaveSettingDB("RequireSyncTime", Value, 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("RequireSyncTime", Value, 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property

    Public Property CurrentPrinter() As String
        Get
            ' CurrentPrinterName splices this value into SQL, so it must be text that reads as a
            ' SQL value, as the "-1" literal does.
            Return Reg.GetSettingDB("CurrentPrinter", "-1", Db, True)
        End Get
        Set(ByVal Value As String)
            Reg.SaveSettingDB("CurrentPrinter", Value, 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("CurrentPrinter", Value, 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    Public ReadOnly Property CurrentPrinterName() As String
        Get
            ' Goes through Options rather than Me, so it depends on that instance. It trims the
            ' port and splices it unquoted into the WHERE clause; with "-1" the query reads WHERE
            ' Port = -1.
            Return Db.SQLScalar("SELECT Name FROM Printers WHERE Port = " & Options.CurrentPrinter.Trim)
        End Get
    End Property
    Public ReadOnly Property GetPrinterPortByName(ByVal Name As String) As String
        Get
            ' Doubling each single quote keeps names with apostrophes inside the literal: Lab's
            ' Printer becomes 'Lab''s Printer'. This is the reverse lookup of CurrentPrinterName.
            Return Db.SQLScalar("SELECT Port FROM Printers WHERE Name = '" & _
                                  Replace(Name, "'", "''") & "'")
        End Get
    End Property
    Public Property RequireSync() As String
        Get
            ' RequireSync and SuggestSync are stored under their own keys, separate from the
            ' matching *Time keys. Writing one leaves the other untouched.
            Return Reg.GetSettingDB("RequireSync", "1", Db, True)
        End Get
        Set(ByVal Value As String)
            Reg.SaveSettingDB("RequireSync", Value, 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("RequireSync", Value, 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    Public Property SuggestSync() As String
        Get
            Return Reg.GetSettingDB("SuggestSync", "1", Db, True)
        End Get
        Set(ByVal Value As String)
            Reg.SaveSettingDB("SuggestSync", Value, 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("SuggestSync", Value, 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    Public Property SpendingLimit() As Integer
        Get
            ' CInt rounds fractional text to even, so a stored "12.5" reads as 12 and "13.5" as
            ' 14. Non-numeric text throws.
            Return CInt(Reg.GetSettingDB("SpendingLimit", "99999", Db, True))
        End Get
        Set(ByVal Value As Integer)
            Reg.SaveSettingDB("SpendingLimit", CStr(Value), 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("SpendingLimit", CStr(Value), 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    Public Property NonCommissaryBalance() As Integer
        Get
            ' Stored as text and converted with CInt on every read; "0" is the literal passed with
            ' the key.
            Return CInt(Reg.GetSettingDB("NonCommissaryBalance", "0", Db, True))
        End Get
        Set(ByVal Value As Integer)
            Reg.SaveSettingDB("NonCommissaryBalance", CStr(Value), 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("NonCommissaryBalance", CStr(Value), 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    Public Property OnsitePriceList() As Integer
        Get
            Return CInt(Reg.GetSettingDB("OnsitePriceList", "0", Db, True))
        End Get
        Set(ByVal Value As Integer)
            Reg.SaveSettingDB("OnsitePriceList", CStr(Value), 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("OnsitePriceList", CStr(Value), 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    Public Property ReceiptMessage() As String
        Get
            ' The property name and the key differ: the message is stored under RcptAuthState.
            ' Renaming the property is harmless, but changing the key string orphans values
            ' already saved in both stores.
            Return Reg.GetSettingDB("RcptAuthState", "By signing, I authorize the deduction of funds from my account.", Db, True)
        End Get
        Set(ByVal Value As String)
            Reg.SaveSettingDB("RcptAuthState", Value, 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("RcptAuthState", Value, 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
    Public Property ReceiptSignature() As Boolean
        Get
            ' Stored under ReceiptComSigLine rather than the property name. The "True" literal and
            ' CStr output both use the text form that CBool reads back.
            Return CBool(Reg.GetSettingDB("ReceiptComSigLine", "True", Db, True))
        End Get
        Set(ByVal Value As Boolean)
            Reg.SaveSettingDB("ReceiptComSigLine", CStr(Value), 0, 0, 0, True, True, Db, True, "")
            BackupReg.SaveSettingDB("ReceiptComSigLine", CStr(Value), 0, 0, 0, True, True, TxnBackupDb, True, "")
        End Set
    End Property
End Class
