' Provides assertion checks that still run in release builds and that, rather than throwing or
' halting, report a failed condition by passing a message built from an AssertIDs member to
' MsgBoxOK. AssertTrue reports when its condition is False, AssertFalse when it is True, and
' Unreachable reports unconditionally for paths that should not run. Every routine returns
' normally afterwards, so callers must still handle the bad value themselves, as
' StandardEditionLabelMap does by clamping an out-of-range label to MIN_LABEL.
Option Strict On
Option Explicit On

Imports System.Windows.Forms

Public Module Assert
    ''' <summary>
    ''' Enum ToString yields the member name, so messages show names like ASSERT_101 even though
    ''' that member's value is 307; the name, not the number, is what appears on screen.
    ''' </summary>
    Public Enum AssertIDs As Integer
        ASSERT_301 = 301
        ASSERT_302 = 302
        ASSERT_303 = 303
        ASSERT_304 = 304
        ASSERT_305 = 305
        ASSERT_306 = 306
        ASSERT_101 = 307
        ASSERT_102 = 308
        ASSERT_103 = 309
        ASSERT_104 = 310
        ASSERT_105 = 311
        ASSERT_106 = 312
        ASSERT_107 = 313
        ASSERT_108 = 314
        ASSERT_109 = 315
        ASSERT_110 = 316
        ASSERT_111 = 317
        ASSERT_112 = 318
        ASSERT_113 = 319
        ASSERT_114 = 320
        ASSERT_115 = 321
        ASSERT_116 = 322
        ASSERT_117 = 323
        ASSERT_118 = 324
        ASSERT_119 = 325
        ASSERT_201 = 326
        ASSERT_202 = 327
        ASSERT_203 = 328
        ASSERT_204 = 329
        ASSERT_205 = 330
        ASSERT_206 = 331
        ASSERT_207 = 332
        ASSERT_208 = 333
        ASSERT_209 = 334
        ASSERT_210 = 335
        ASSERT_211 = 336
        ASSERT_212 = 337
        ASSERT_213 = 338
        ASSERT_214 = 339
        ASSERT_215 = 340
        ASSERT_216 = 341
        ASSERT_217 = 342
        ASSERT_218 = 343
        ASSERT_219 = 344
        ASSERT_507 = 507
        ASSERT_508 = 508
        ASSERT_509 = 509
        ASSERT_510 = 510
        ASSERT_511 = 511
        ASSERT_512 = 512
        ASSERT_513 = 513
        ASSERT_514 = 514
        ASSERT_515 = 515
        ASSERT_516 = 516
        ASSERT_517 = 517
        ASSERT_518 = 518
        ASSERT_519 = 519
        ASSERT_520 = 520
        ASSERT_521 = 521
        ASSERT_528 = 528
        ASSERT_531 = 531
        ASSERT_534 = 534
        ASSERT_549 = 549
        ASSERT_550 = 550
        ASSERT_701 = 701
        ASSERT_702 = 702
        ASSERT_703 = 703
        ASSERT_704 = 704
        ASSERT_705 = 705
        ASSERT_706 = 706
        ASSERT_707 = 707
        ASSERT_709 = 709
        ASSERT_710 = 710
        ASSERT_711 = 711
        'Errors in AppLabel code
        ASSERT_721 = 721
        ASSERT_723 = 723
        ASSERT_724 = 724
        ASSERT_725 = 725
        ASSERT_726 = 726
        ASSERT_727 = 727
        ASSERT_729 = 729
        ASSERT_730 = 730
        ASSERT_732 = 732
        ASSERT_733 = 733
        ASSERT_735 = 735
        ASSERT_736 = 736
        ASSERT_737 = 737
        ASSERT_738 = 738
        ASSERT_739 = 739
        ASSERT_741 = 741
        ASSERT_742 = 742
        ASSERT_743 = 743
        ASSERT_744 = 744
        ASSERT_745 = 745
        ASSERT_751 = 751
        ASSERT_752 = 752
        ASSERT_753 = 753
        ASSERT_908 = 908
        ASSERT_919 = 919
        ASSERT_920 = 920
        ASSERT_946 = 946
        ASSERT_947 = 947
        ASSERT_1000 = 1000
    End Enum
    ''' <summary>
    ''' Shows "Assertion failure: " plus the member name only when condition is False; for example,
    ''' AssertTrue(5 &lt;= 10, ASSERT_727) shows nothing.
    ''' </summary>
    Public Sub AssertTrue(ByVal condition As Boolean, ByVal ID As AssertIDs)
        'A debugging procedure (since debug.assert is not fired during release ) that displays error message if something went wrong
        If Not condition Then
            MsgBoxOK("Assertion failure: " & ID.ToString, MessageBoxIcon.Information)
        End If
    End Sub
    ''' <summary>
    ''' Same check with extraInfo appended on a new line after the ID, for context such as the
    ''' offending value.
    ''' </summary>
    Public Sub AssertTrue(ByVal condition As Boolean, ByVal extraInfo As String, ByVal ID As AssertIDs)
        If Not condition Then
            MsgBoxOK("Assertion failure: " & ID.ToString & vbCrLf & extraInfo, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Inverse check: reports when condition is True, with "False" in the message to tell it apart
    ''' from AssertTrue.
    ''' </summary>
    Public Sub AssertFalse(ByVal condition As Boolean, ByVal ID As AssertIDs)
        If condition Then
            MsgBoxOK("Assertion False failure: " & ID.ToString, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Reports with no condition, so it belongs only on paths the caller believes cannot run;
    ''' execution then continues past it.
    ''' </summary>
    Public Sub Unreachable(ByVal ID As AssertIDs)
        MsgBoxOK("Supposedly unreachable code: " & ID.ToString, MessageBoxIcon.Information)
    End Sub
    Public Sub Unreachable(ByVal msg As String, ByVal ID As AssertIDs)
        MsgBoxOK("Supposedly unreachable code: " & ID.ToString & vbCrLf & msg, MessageBoxIcon.Information)
    End Sub
End Module
