''' <summary>
''' Empty subclasses that give the framework's collection and business base classes local names.
''' </summary>
Public Class SOSCollectionBase
    Inherits Framework.Core.UtilityCollectionBase

End Class

Public Class SOSBusinessBase
    Inherits Framework.Core.UtilityBusinessBase

End Class
