Imports System.Runtime.Serialization

''' <summary>
''' A device of a later kind. QueryHardware leaves these out, for clients that do not know them;
''' QueryHardware2 returns them.
''' </summary>
<DataContract>
Public MustInherit Class DeviceBase2
    Inherits DeviceBase
End Class
