' Provides a base class whose protected helpers read and write user-defined fields on Outlook
' items. Each reader looks a field up by name and converts its value, returning the type's default
' when the collection or field is absent. WriteUDF uses CheckOrAddUDF to find or create the field,
' then assigns only when the value differs, reporting whether it wrote. Call-site tags from the
' two enums are passed in, and UDFerrMsg puts a SetUDFcaller name into error text.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class OutlookUDF

    ''' <summary>
    ''' These outcome codes are returned through the ByRef result of CheckOrAddUDF and WriteUDF.
    ''' </summary>
    Protected Enum CheckOrAddUDFresult
        UDFexists = 1
        UDFnotFound = 2
        UDFadded = 3
        UDFaddError = 4
        UDFtypeError = 5
    End Enum

    ''' <summary>
    ''' The code treats Nothing from the name indexer as a missing field, and returns Nothing when
    ''' the collection itself is Nothing.
    ''' </summary>
    Protected Function GetUDF(UDFs As Outlook.UserProperties, fieldName As String) As Outlook.UserProperty
        Dim res As Outlook.UserProperty = Nothing

        If (UDFs IsNot Nothing) Then
            res = UDFs(fieldName)
        End If

        Return res
    End Function

    ''' <summary>
    ''' The result is Nothing when the field is absent or its value is not a String, because TryCast
    ''' gives Nothing instead of throwing.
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
    ''' An absent field gives False here, and Date.MinValue, 0 or 0.0 in the readers below. A
    ''' present value that can't be converted makes the conversion throw.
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
    ''' A missing date reads as Date.MinValue, which DateIsSet treats as unset.
    ''' </summary>
    Protected Function ReadDateUDF(UDFs As Outlook.UserProperties, fieldName As String, caller As GetUDFcaller) As Date
        Dim res As Date
        Dim udf As Outlook.UserProperty = GetUDF(UDFs, fieldName)
        If (udf IsNot Nothing) Then
            res = CDate(udf.Value)
        End If
        Return res
    End Function

    Protected Function ReadIntegerUDF(UDFs As Outlook.UserProperties, fieldName As String, caller As GetUDFcaller) As Integer
        Dim res As Integer
        Dim udf As Outlook.UserProperty = GetUDF(UDFs, fieldName)
        If (udf IsNot Nothing) Then
            res = CInt(udf.Value)
        End If

        Return res
    End Function

    Protected Function ReadDblUDF(UDFs As Outlook.UserProperties, fieldName As String, caller As GetUDFcaller) As Double
        Dim res As Double
        Dim udf As Outlook.UserProperty = GetUDF(UDFs, fieldName)
        If (udf IsNot Nothing) Then
            res = CDbl(udf.Value)
        End If

        Return res
    End Function

    ''' <summary>
    ''' The result is True only when newValue was actually assigned. addUDF decides whether a
    ''' missing field is created, and result receives CheckOrAddUDF's outcome.
    ''' </summary>
    Protected Function WriteUDF(ByRef result As CheckOrAddUDFresult, UDFs As Outlook.UserProperties, UDFname As String, 
        UDFtype As Outlook.OlUserPropertyType, newValue As Object, ByRef addUDF As Boolean, caller As SetUDFcaller) As Boolean
        Dim res As Boolean = False
        If (UDFs IsNot Nothing) Then
            Dim udf As Outlook.UserProperty = CheckOrAddUDF(result, UDFs, UDFname, UDFtype, addUDF)
            ' A field the item lacks and that was not added is left unwritten.
            If (udf Is Nothing) Then Return False
            Dim existingValue As Object = udf.Value
            Dim match As Boolean
            ' Number fields are compared through DblEqZero, and other types through Equals on the
            ' stored value, so an equal value skips the write.
            If (UDFtype = Outlook.OlUserPropertyType.olNumber) Then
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

    Protected Function CheckOrAddUDF(ByRef result As CheckOrAddUDFresult, ByRef UDFs As Outlook.UserProperties, ByRef UDFname As String, 
        UDFtype As Outlook.OlUserPropertyType, addUDF As Boolean, Optional defaultValue As Object = Nothing, 
                                     Optional integerOK As Boolean = False) As Outlook.UserProperty

        ' result starts as UDFnotFound and becomes UDFaddError once adding is tried, then UDFadded
        ' on success. An existing field gives UDFexists without any check of its type.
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
                        ' With integerOK, a number or duration field that COM refuses is retried
                        ' once as olInteger. The retry is itself olInteger, so a second failure
                        ' ends the loop with UDFaddError, and udf stays Nothing.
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

    Protected Function UDFerrMsg(OutlookItem As Object, ex As Exception, UDFname As String, caller As SetUDFcaller) As String
        ' The message has four lines: the item's subject, the caller tag's enum name, "SetUDF
        ' error: " with the full exception text, and the field name.
        Dim res As String = SafeSubject(OutlookItem) _
            + Environment.NewLine + caller.ToString() _
            + Environment.NewLine + "SetUDF error: " _
            + ex.ToString() _
            + Environment.NewLine + UDFname

        Return res
    End Function

End Class

''' <summary>
''' Each write call site passes one of these tags, and UDFerrMsg shows the tag's name.
''' CurrentConstraint passes SetUDF_23 and SetUDF_24.
''' </summary>
Public Enum SetUDFcaller
    SetUDF_1 = 1
    SetUDF_2 = 2
    SetUDF_3 = 3
    SetUDF_4 = 4
    SetUDF_5 = 5
    SetUDF_6 = 6
    SetUDF_7 = 7
    SetUDF_8 = 8
    SetUDF_9 = 9
    SetUDF_10 = 10
    SetUDF_11 = 11
    SetUDF_12 = 12
    SetUDF_13 = 13
    SetUDF_14 = 14
    SetUDF_15 = 15
    SetUDF_16 = 16
    SetUDF_17 = 17
    SetUDF_18 = 18
    SetUDF_19 = 19
    SetUDF_20 = 20
    SetUDF_21 = 21
    SetUDF_22 = 22
    SetUDF_23 = 23
    SetUDF_24 = 24
    SetUDF_25 = 25
    SetUDF_26 = 26
    SetUDF_27 = 27
    SetUDF_28 = 28
    SetUDF_29 = 29
    SetUDF_30 = 30
    SetUDF_31 = 31
    SetUDF_32 = 32
    SetUDF_33 = 33
    SetUDF_34 = 34
    SetUDF_35 = 35
    SetUDF_36 = 36
    SetUDF_37 = 37
    SetUDF_38 = 38
    SetUDF_39 = 39
    SetUDF_40 = 40
    SetUDF_41 = 41
    SetUDF_42 = 42
    SetUDF_43 = 43
    SetUDF_44 = 44
    SetUDF_45 = 45
    SetUDF_46 = 46
    SetUDF_47 = 47
    SetUDF_48 = 48
    SetUDF_49 = 49
    SetUDF_50 = 50
    SetUDF_51 = 51
    SetUDF_52 = 52
    SetUDF_53 = 53
    SetUDF_54 = 54
    SetUDF_55 = 55
    SetUDF_56 = 56
    SetUDF_57 = 57
    SetUDF_58 = 58
    SetUDF_59 = 59
    SetUDF_60 = 60
    SetUDF_61 = 61
    SetUDF_62 = 62
    SetUDF_63 = 63
    SetUDF_64 = 64
    SetUDF_65 = 65
    SetUDF_66 = 66
    SetUDF_67 = 67
    SetUDF_68 = 68
    SetUDF_69 = 69
    SetUDF_70 = 70
    SetUDF_71 = 71
    SetUDF_72 = 72
    SetUDF_73 = 73
    SetUDF_74 = 74
    SetUDF_75 = 75
    SetUDF_76 = 76
    SetUDF_77 = 77
    SetUDF_78 = 78
    SetUDF_79 = 79
    SetUDF_80 = 80
    SetUDF_81 = 81
    SetUDF_82 = 82
    SetUDF_83 = 83
    SetUDF_84 = 84
    SetUDF_85 = 85
    SetUDF_86 = 86
    SetUDF_87 = 87
    SetUDF_88 = 88
    SetUDF_89 = 89
    SetUDF_90 = 90
    SetUDF_91 = 91
    SetUDF_92 = 92
    SetUDF_93 = 93
    SetUDF_94 = 94
    SetUDF_95 = 95
    SetUDF_96 = 96
End Enum

''' <summary>
''' These are the matching tags for read call sites, accepted by the Read*UDF helpers.
''' </summary>
Public Enum GetUDFcaller
    GetUDF_1 = 1
    GetUDF_2 = 2
    GetUDF_3 = 3
    GetUDF_4 = 4
    GetUDF_5 = 5
    GetUDF_6 = 6
    GetUDF_7 = 7
    GetUDF_8 = 8
    GetUDF_9 = 9
    GetUDF_10 = 10
    GetUDF_11 = 11
    GetUDF_12 = 12
    GetUDF_13 = 13
    GetUDF_14 = 14
    GetUDF_15 = 15
    GetUDF_16 = 16
    GetUDF_17 = 17
    GetUDF_18 = 18
    GetUDF_19 = 19
    GetUDF_20 = 20
    GetUDF_21 = 21
    GetUDF_22 = 22
    GetUDF_23 = 23
    GetUDF_24 = 24
    GetUDF_25 = 25
    GetUDF_26 = 26
    GetUDF_27 = 27
    GetUDF_28 = 28
    GetUDF_29 = 29
    GetUDF_30 = 30
    GetUDF_31 = 31
    GetUDF_32 = 32
    GetUDF_33 = 33
    GetUDF_34 = 34
    GetUDF_35 = 35
    GetUDF_36 = 36
    GetUDF_37 = 37
    GetUDF_38 = 38
    GetUDF_39 = 39
    GetUDF_40 = 40
    GetUDF_41 = 41
    GetUDF_42 = 42
    GetUDF_43 = 43
    GetUDF_44 = 44
End Enum
