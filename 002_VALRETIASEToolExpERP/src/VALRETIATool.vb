''' <summary>
''' The Export to ERP tool: holds the options, the language texts and the CAD application that the
''' dialog and the export use.
''' </summary>
Public Class VALRETIATool
    Inherits ToolBase

    Friend Shared Property MyOptions As MyProgramOptions
    Friend Shared Property MyNls As VALRETIA.Framework.Text.NLS
    Friend Shared Property SEApplication As SolidEdgeFramework_VALRETIA.Application

End Class
