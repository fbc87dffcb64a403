Option Strict On 
Option Explicit On

''' <summary>
''' Inclusive bounds for a label number; AppLabel checks map values against them.
''' </summary>
Module LabelConstants
    'This file contains the constant declarations
    'for 'Talneno' Category Labels
    Public Const MIN_LABEL As Integer = 0       '0 for colour "none"
    Public Const MAX_LABEL As Integer = 10      '10 = Categories C1..C10
End Module
