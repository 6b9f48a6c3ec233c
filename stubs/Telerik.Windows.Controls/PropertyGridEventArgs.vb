' Stand-in for Telerik's property grid events: a property definition being made (which the handler may cancel), and an edit that has ended.
Namespace Telerik.Windows.Controls.Data.PropertyGrid
    Public Class AutoGeneratingPropertyDefinitionEventArgs
        Inherits System.ComponentModel.CancelEventArgs

        Public Property PropertyDefinition As PropertyDefinition
    End Class

    Public Class PropertyGridEditEndedEventArgs
        Inherits EventArgs

        Public Property EditedPropertyDefinition As PropertyDefinition
    End Class
End Namespace
