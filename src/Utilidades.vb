''' <summary>
''' The log that every layout writes to.
''' </summary>
Public Module Utilidades

    Public ReadOnly log As NLog.Logger = NLog.LogManager.GetLogger("ServiceEtiquetas")

End Module
