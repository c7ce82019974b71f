' Declares two enumerations, StatoClient with two members and StatoServer with six.
Namespace RENREVO
    Public Enum StatoClient
        Disconnesso
        Connesso
    End Enum
    Public Enum StatoServer
        Fermo
        Avviato
        Accetta
        AccettaTCP
        AccettaUDP
        NonAccetta
    End Enum
End Namespace
