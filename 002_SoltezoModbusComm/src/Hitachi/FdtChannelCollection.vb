''' <summary>
''' The DTM's channels, as the frame receives them from IDtmChannel.GetChannels.
''' </summary>
Namespace Global.Hitachi.FdtChannelCollection

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class ChannelCollection
        Inherits System.Collections.ObjectModel.Collection(Of Jigfdt.Fdt100.IFdtChannel)
        Implements Jigfdt.Fdt100.IFdtChannelCollection
    End Class

End Namespace
