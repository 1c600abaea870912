' Stand-in for the Excel and Office interop enums that the add-in names early-bound. Values as in Excel.
Namespace Microsoft.Office.Core
    Public Enum MsoControlType
        msoControlButton = 1
        msoControlPopup = 10
    End Enum
    Public Enum MsoFileDialogType
        msoFileDialogFolderPicker = 4
    End Enum
End Namespace

Namespace Microsoft.Office.Interop.Excel
    Public Enum XlCalculation
        xlCalculationAutomatic = -4105
        xlCalculationManual = -4135
        xlCalculationSemiautomatic = 2
    End Enum
    Public Enum XlPasteType
        xlPasteValues = -4163
    End Enum
    Public Enum XlPasteSpecialOperation
        xlPasteSpecialOperationNone = -4142
    End Enum
    Public Enum XlLayoutRowType
        xlCompactRow = 0
        xlTabularRow = 1
    End Enum
    Public Enum XlConsolidationFunction
        xlAverage = -4106
        xlCount = -4112
        xlMax = -4136
        xlMin = -4139
        xlSum = -4157
    End Enum
    ''' <summary>
    ''' Excel also has xlRowField = 1, which is not a member here, so a row orientation can be set
    ''' only as the number.
    ''' </summary>
    Public Enum XlPivotFieldOrientation
        xlHidden = 0
        xlColumnField = 2
        xlPageField = 3
        xlDataField = 4
    End Enum
    Public Enum XlPivotFieldDataType
        xlDate = 2
        xlNumber = -4145
        xlText = -4158
    End Enum
    Public Enum XlSheetType
        xlWorksheet = -4167
    End Enum
    Public Enum XlEnableCancelKey
        xlDisabled = 0
        xlInterrupt = 1
    End Enum
    Public Enum XlCalculationInterruptKey
        xlNoKey = 0
        xlAnyKey = 2
    End Enum
    Public Enum XlFixedFormatType
        xlTypePDF = 0
    End Enum
    Public Enum Constants
        xlOff = -4146
    End Enum
End Namespace
