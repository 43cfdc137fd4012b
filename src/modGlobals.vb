Imports System.IO.Ports

''' <summary>
''' ArduinoPort holds 1-based indices into port_list. SelectedPortNames holds the matching names in
''' the same order and is filled by Main before any mode runs.
''' </summary>
Module modGlobals

    'Serial port that Arduino is connected to
    Friend ComPort As SerialPort = Nothing

    'List to contain websocket cliens
    Friend clients As List(Of Object) = New List(Of Object)

    'FIFO-List
    Friend queue As System.Collections.Concurrent.ConcurrentQueue(Of Object) = New System.Collections.Concurrent.ConcurrentQueue(Of Object)

    'Used to determine when to stop reading
    Friend BreakReading As Boolean = False

    'Selected port numbers
    Friend ArduinoPort As Integer() = Nothing


    'Contains names of serial ports
    Friend port_list As List(Of String)

    'Contains selected port names (not indices)
    Friend SelectedPortNames As New List(Of String)

    'Operational mode
    Friend mode As Integer = Nothing

    'Array of serial port objects
    Friend DetectorPorts As New Dictionary(Of Integer, SerialPort)


End Module
