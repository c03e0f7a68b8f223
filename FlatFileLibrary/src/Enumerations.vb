''' <summary>
''' Declares the enumerations and delegate types that the rest of the library shares for rule kinds,
''' comparison operators, benchmark kinds, databases, file layouts, action kinds and error codes.
''' The order of EnumActionType matters: RowAction sorts and compares actions by this underlying
''' value, so Dummy ranks lowest and Delete ranks below Move, Replace, Copy and Merge. RowAction
''' passes FlatFileErrorCodes values to the error logger when an action name or its format is
''' invalid.
''' </summary>
Public Enum CardinalityType
    [NotExists]
    [Exists]
    [Condition]
End Enum

Public Enum ChecksCollectionType
    [NotCollection]
    [OrCollection]
    [AndCollection]
End Enum

Public Delegate Function ContinueChecks() As Boolean

Public Enum DataRuleType
    [None]
    [Value]
    [Length]
    [Compare]
    [Reference]
    [Records]
    [Required]
    [Unique]
    [Empty]
    [AndContainer]
    [OrContainer]
    [NotContainer]
    [Query]
    [MultipleColumnUnique]
End Enum

Public Enum EnumOperator
    [IsEqual] = 0
    [NotEquals] = 1
    [EqualsOrLess] = 2
    [EqualsOrGreater] = 3
    [Greater] = 4
    [Less] = 5
    [IsLike] = 6
    [IsIn] = 7
    [RegularExpression] = 8
    [IsNotSet] = 9
    [IsNull] = 10
    [IsNotNull] = 11
    [IsBetween] = 12
End Enum

Public Enum ValueCheckerType
    [Value]
    [Length]
End Enum

Public Delegate Function ValueRuleFunction(ByVal value As String) As String

Public Enum EnumBenchmarkType
    [None]
    [StringType]
    [StringArray]
    [Numeric]
    [NumericArray]
    [DateType]
    [DateArray]
End Enum

Public Enum EnumDatabase
    [Oracle]
    [SqlServer]
    [MSAccess]
    [MySql]
End Enum

Public Enum FileType
    [Delimited]
    [Fixed]
End Enum

Public Enum EnumActionType
    [Dummy]
    [Delete]
    [Move]
    [Replace]
    [Copy]
    [Merge]
End Enum

Public Enum FieldConditionType
    Mapping
    Value
End Enum

''' <summary>
''' Codes logged with the execution errors they name.
''' </summary>
Public Enum FlatFileErrorCodes
    [WrongActionName]
    [InvalidFormatInAction]
End Enum

Public Enum XsltLocation
    Home
    Online
    Custom
End Enum
