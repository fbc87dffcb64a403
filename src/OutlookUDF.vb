Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' Base class for reading and writing Outlook user-defined fields (UDFs) on items.
''' </summary>
Public Class OutlookUDF

    Protected Enum CheckOrAddUDFresult
        UDFexists = 1
        UDFnotFound = 2
        UDFadded = 3
        UDFaddError = 4
        UDFtypeError = 5
    End Enum

    Protected Function GetUDF(UDFs As Outlook.UserProperties, fieldName As String) As Outlook.UserProperty
        Dim res As Outlook.UserProperty = Nothing

        If (UDFs IsNot Nothing) Then
            res = UDFs(fieldName)
        End If

        Return res
    End Function

    ''' <summary>
    ''' Returns Nothing when the field is missing or its value is not a String.
    ''' </summary>
    Protected Function ReadTextUDF(UDFs As Outlook.UserProperties, fieldName As String, caller As GetUDFcaller) As String
        Dim res As String = Nothing
        Dim udf As Outlook.UserProperty = GetUDF(UDFs, fieldName)
        If (udf IsNot Nothing) Then
            res = TryCast(udf.Value, String)
        End If
        Return res
    End Function

    ''' <summary>
    ''' A missing field gives False. A value that cannot be converted throws.
    ''' </summary>
    Protected Function ReadBoolUDF(UDFs As Outlook.UserProperties, fieldName As String, caller As GetUDFcaller) As Boolean
        Dim res As Boolean
        Dim udf As Outlook.UserProperty = GetUDF(UDFs, fieldName)
        If (udf IsNot Nothing) Then
            res = CBool(udf.Value)
        End If
        Return res
    End Function

    ''' <summary>
    ''' A missing field gives Date.MinValue, which DateIsSet treats as unset.
    ''' </summary>
    Protected Function ReadDateUDF(UDFs As Outlook.UserProperties, fieldName As String, caller As GetUDFcaller) As Date
        Dim res As Date
        Dim udf As Outlook.UserProperty = GetUDF(UDFs, fieldName)
        If (udf IsNot Nothing) Then
            res = CDate(udf.Value)
        End If
        Return res
    End Function

    ''' <summary>
    ''' A missing field gives 0. A value that cannot be converted throws.
    ''' </summary>
    Protected Function ReadIntegerUDF(UDFs As Outlook.UserProperties, fieldName As String, caller As GetUDFcaller) As Integer
        Dim res As Integer
        Dim udf As Outlook.UserProperty = GetUDF(UDFs, fieldName)
        If (udf IsNot Nothing) Then
            res = CInt(udf.Value)
        End If

        Return res
    End Function

    ''' <summary>
    ''' A missing field gives 0.
    ''' </summary>
    Protected Function ReadDblUDF(UDFs As Outlook.UserProperties, fieldName As String, caller As GetUDFcaller) As Double
        Dim res As Double
        Dim udf As Outlook.UserProperty = GetUDF(UDFs, fieldName)
        If (udf IsNot Nothing) Then
            res = CDbl(udf.Value)
        End If

        Return res
    End Function

    ''' <summary>
    ''' Writes only when the value has changed and returns True if it wrote, so callers can tell
    ''' whether the item needs saving.
    ''' </summary>
    Protected Function WriteUDF(ByRef result As CheckOrAddUDFresult, UDFs As Outlook.UserProperties, UDFname As String, 
        UDFtype As Outlook.OlUserPropertyType, newValue As Object, ByRef addUDF As Boolean, caller As SetUDFcaller) As Boolean
        Dim res As Boolean = False
        If (UDFs IsNot Nothing) Then
            Dim udf As Outlook.UserProperty = CheckOrAddUDF(result, UDFs, UDFname, UDFtype, addUDF)
            Dim existingValue As Object = udf.Value
            Dim match As Boolean
            If (UDFtype = Outlook.OlUserPropertyType.olNumber) Then
                ' Equals on boxed values is False across types, e.g. Double 5 against Integer 5,
                ' so numbers are compared with DblEqZero instead.
                match = DblEqZero(existingValue, newValue)
            Else
                match = existingValue.Equals(newValue)
            End If
            If Not (match) Then
                UDFs(UDFname).Value = newValue
                res = True
            End If
        End If
        Return res
    End Function

    ''' <summary>
    ''' Returns Nothing with UDFnotFound or UDFaddError when the field is missing and cannot be
    ''' added. defaultValue is applied only to a newly added field.
    ''' </summary>
    Protected Function CheckOrAddUDF(ByRef result As CheckOrAddUDFresult, ByRef UDFs As Outlook.UserProperties, ByRef UDFname As String, 
        UDFtype As Outlook.OlUserPropertyType, addUDF As Boolean, Optional defaultValue As Object = Nothing, 
                                     Optional integerOK As Boolean = False) As Outlook.UserProperty

        result = CheckOrAddUDFresult.UDFnotFound
        Dim OKtoRetry As Boolean = False

        Dim udf As Outlook.UserProperty = UDFs(UDFname)
        If (udf Is Nothing) Then
            If (addUDF) Then
                result = CheckOrAddUDFresult.UDFaddError
                Do
                    Try
                        udf = UDFs.Add(UDFname, UDFtype)
                        result = CheckOrAddUDFresult.UDFadded
                        OKtoRetry = False

                        If (defaultValue IsNot Nothing) Then
                            udf.Value = defaultValue
                        End If
                    Catch ex As COMException
                        OKtoRetry = False
                        ' Retries only once: after the switch the type is olInteger, so a second
                        ' failure ends the loop.
                        If (integerOK AndAlso (UDFtype = Outlook.OlUserPropertyType.olNumber Or UDFtype = Outlook.OlUserPropertyType.olDuration)) Then
                            UDFtype = Outlook.OlUserPropertyType.olInteger
                            OKtoRetry = True   ' try again with a different UDF type
                        End If
                        ' otherwise the UDF wasn't able to be added
                    End Try
                Loop While OKtoRetry
            End If
        Else
            result = CheckOrAddUDFresult.UDFexists
        End If

        Return udf
    End Function

    ''' <summary>
    ''' Builds a multi-line message with the item subject, the caller, the exception and the field
    ''' name.
    ''' </summary>
    Protected Function UDFerrMsg(OutlookItem As Object, ex As Exception, UDFname As String, caller As SetUDFcaller) As String
        Dim res As String = SafeSubject(OutlookItem) _
            + Environment.NewLine + caller.ToString() _
            + Environment.NewLine + "SetUDF error: " _
            + ex.ToString() _
            + Environment.NewLine + UDFname

        Return res
    End Function

End Class
