' Declares a factory contract whose single method hands out a new Stream on each request.
Imports System.IO

Public Interface IStreamFactory
    Function CreateStream() As Stream
End Interface
