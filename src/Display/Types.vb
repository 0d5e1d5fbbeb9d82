Namespace Display

    ''' <summary>Enumerates the different types of action that a control can perform on Zeus</summary>
    ''' <remarks></remarks>
    Public Enum ACTION_TYPE As Integer

        ''' <summary>Action causes a change in set on the hardware</summary>
        ''' <remarks></remarks>
        CHANGE_SET = 0

        ''' <summary>Action causes a a new page to be loaded into the gui window</summary>
        ''' <remarks></remarks>
        GOTO_PAGE = 1

        ''' <summary>Action causes an execute process to be commenced on the hardware</summary>
        ''' <remarks></remarks>
        EXECUTE = 2

        ''' <summary>Action causes a change to a controls item on a page</summary>
        ''' <remarks></remarks>
        CHANGE_PAGEITEM = 3

        ''' <summary>Action Caues logging to be set on the relevent label or data item</summary>
        ''' <remarks></remarks>
        SET_LOGGING = 4

        ''' <summary>Action causes the data item to be changed to a new value</summary>
        ''' <remarks>This is calculated at runtime and is displayed in the end user GUI as a numeric up/down control and possibly a
        ''' gauge control</remarks>
        CHANGE_DATAITEM = 5

    End Enum

    ''' <summary>
    ''' Implicit values from LABEL = 0 to LED = 7, so new types belong at the end. Inside this
    ''' namespace, ACTION_TYPE means the enum above, so DorbeRen.ACTION_TYPE has to be written
    ''' out in full.
    ''' </summary>
    Public Enum CONTROL_TYPE As Integer
        ''' <summary>A user customisable label</summary>
        LABEL

        ''' <summary>Is a button that can call other actions on a control</summary>
        BUTTON

        ''' <summary>A user customisable text box to input data</summary>
        TEXTBOX

        ''' <summary>A user customisable container for other controls</summary>
        PANEL

        ''' <summary>A rectangle where the us er defines the background colour</summary>
        SHAPE

        ''' <summary>A frame that behaves as a picture and can call other actions when it receives an action call</summary>
        PICTURE

        ''' <summary>A chart of time vs data variety</summary>
        CHART

        ''' <summary>A small box that defines a colour for os and another colour for off</summary>
        LED

        
    End Enum


End Namespace
