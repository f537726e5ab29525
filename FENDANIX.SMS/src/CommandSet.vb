''' <summary>
''' The command_id of each packet (SMPP 3.4). A response is its request's id with the top bit set.
''' UnknownPacket is this library's own mark for a command it cannot read.
''' </summary>
Public Enum CommandSet As UInt32
    GenericNack = &H80000000UI
    QuerySm = &H3
    QuerySmResp = &H80000003UI
    SubmitSm = &H4
    SubmitSmResp = &H80000004UI
    DeliverSm = &H5
    DeliverSmResp = &H80000005UI
    Unbind = &H6
    UnbindResp = &H80000006UI
    BindTransceiver = &H9
    BindTransceiverResp = &H80000009UI
    EnquireLink = &H15
    EnquireLinkResp = &H80000015UI
    SubmitMulti = &H21
    SubmitMultiResp = &H80000021UI
    UnknownPacket = &HFFFFFFFFUI
End Enum
