' Captures the current culture's decimal and list separators once, when the module is first used,
' beside a fixed percent symbol.
Option Explicit On
Option Strict On

Imports System
Imports System.Globalization

Public Module RegionalSettings

    Public g_decimalSeparator As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
    Public g_listSep As String = CultureInfo.CurrentCulture.TextInfo.ListSeparator
    Public g_percentSymbol As String = "%"
End Module
