Imports System.ComponentModel

''' <summary>
''' What to do when components inserted in an assembly would duplicate existing ones. The values
''' are the positions in the option lists; NotSet selects none.
''' </summary>
Public Enum AssemblyDuplicationFallBackOptions
    <Description("Not set")> NotSet = -1
    <Description("Prompt user for action")> PromptForFormat = 0
End Enum
