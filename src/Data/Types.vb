Namespace Data

    ''' <summary>Types of data source</summary>
    ''' <remarks></remarks>
    Public Enum DATASOURCE_TYPE As Byte
        ''' <summary>
        ''' Implicit values from A429_DATAITEM = 0 to M1553_MESSAGE = 6. Inserting a member
        ''' renumbers every member after it.
        ''' </summary>
        A429_DATAITEM                   'Datasource is a data item for a given a429 label
        A429_LABEL                      'Datasource is a Label for a given A429 channel
        A717_DATAITEM                   'Datasource is a data item for a given A717 word
        A717_WORD                       'Datasource is a data word for a given A717 channel
        M1553_DATAITEM                  'Datasource is a data item for a given M1553 message
        M1553_DATAWORD                  'Datasource is a data word for a given M1553 message
        M1553_MESSAGE                       'Datasource is the sync'd data from the 1553 as a message block for a given n M1553 message Block
    End Enum

    ''' <summary>When data was held for a particular item</summary>
    ''' <remarks></remarks>
    Public Enum DATA_AGE As Integer

        ''' <summary>No Data has been Recieved</summary>
        ''' <remarks></remarks>
        NO_DATA

        ''' <summary>New data was received</summary>
        ''' <remarks></remarks>
        NEW_DATA

        ''' <summary>Old data was recieved</summary>
        ''' <remarks></remarks>
        OLD_DATA

    End Enum
End Namespace
