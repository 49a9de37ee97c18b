''' <summary>
''' Constants and native declarations for recoe13b.dll. Every call after E13B_Init takes the Session
''' handle it returns, and every Integer result is one of the codes below, with zero as the only
''' success value. A usual order is Init, then LoadImage or ImportImage, then Read, then
''' ResultLinesCount. For each line, ResultLineLength comes before the chars, confidences and rects,
''' and FreeImage and Done come last.
''' </summary>
Public Class E13BDemo
    '##################################################################################################################
    '############## Error codes #######################################################################################
    '##################################################################################################################

    'Everything ok
    Public Const E13B_OK = 0

    'Resource errors:
    'Negative returncodes signify resource problems.
    'An Error of class -2 usually is a system resource problem like no memory left or no more file system slots.
    'An Error of class -1 usually is a problem in the used implementation, e.g. an unexpected exception.
    Public Const E13B_NOMEM = (-1)
    ''' <summary>
    ''' Zero is success and every failure code defined here is negative, so a result test of less
    ''' than zero catches all of them.
    ''' </summary>
    Public Const E13B_NORESOURCE = (-2)

    'An Error of class -3 is some software related small problem 
    Public Const E13B_INVALIDHANDLE = -3
    '                                           /* invalid DIB handle */
    Public Const E13B_INVALIDDIB = -4

    '                                           /* Can't find the specified line in the current DIB */
    Public Const E13B_INVALIDLINE = -5

    '                                           /* invalid parameter value passed */
    Public Const E13B_INVALIDPARAMETER = -6
    ''' <summary>
    ''' These are IDs for the ParameterID argument of E13B_SetParameter, not result codes, so they
    ''' use positive values. Each setting takes its value as a plain Integer.
    ''' </summary>
    Public Const E13BPARAM_RECOGNIZESPACE = 1
    Public Const E13BPARAM_ENGINE = 2
    Public Const E13BPARAM_EXPECTEDCHARS = 3
    ''' <summary>
    ''' The four symbol settings have consecutive IDs 4 to 7, so symbol n is SYMBOL1 plus n minus 1,
    ''' for example symbol 3 is 4 + 2 = 6.
    ''' </summary>
    Public Const E13BPARAM_SYMBOL1 = 4
    Public Const E13BPARAM_SYMBOL2 = 5
    Public Const E13BPARAM_SYMBOL3 = 6
    Public Const E13BPARAM_SYMBOL4 = 7
    Public Const E13BPARAM_MAXRESOLUTION = 8
    Public Const E13BPARAM_MULTISPECTRAL = 9

    '/* Basic Function Prototypes: */
    '/* -------------------------- */
    '/*! \fn int E13B_Init(const char * Name, const char * Key, int * Session) */
    '/*! \brief Initialize the OCR Kernel for a single thread, use with Name = NULL.	*/
    '/*! \brief Key can be the location to the List of valid Keys for this Kernel.	*/
    '/*! \brief If no Key is used call with Key = NULL.				*/
    '/*! \brief Session will return a handle to newly created task.			*/
    <Runtime.InteropServices.DllImport("recoe13b.dll")> _
    Public Shared Function E13B_Init(ByVal Name As String, ByVal Key As String, ByRef Session As Integer) As Integer
    End Function

    '/*! \fn int E13B_Done(int Session) */
    '/*! \brief Shutdown the OCR Kernel for one task.					*/
    <Runtime.InteropServices.DllImport("recoe13b.dll")> _
    Public Shared Function E13B_Done(ByVal Session As Integer) As Integer
    End Function

    '/*! \fn int	E13B_Read(int Session, int DIBHandle, BOOL SingleLine); */
    '/*! \brief Recognizes all E13B text rows contained in the given DIB.			*/
    '/*! \brief Use this function to recognize multiple lines in one image.		*/
    '/*! \brief Set SingleLine to TRUE if it is known that only a single line is given in.*/
    '/*! \brief the image - otherwise set SingleLine to FALSE.*/
    <Runtime.InteropServices.DllImport("recoe13b.dll")> _
    Public Shared Function E13B_Read(ByVal Session As Integer, ByVal DIBHandle As Integer, ByVal SingleLine As Boolean) As Integer
    End Function

    '/*! \fn int E13B_ResultLinesCount(int Session, int * Lines);
    '/*! \brief Get the number of recognized lines in the current image.			*/
    <Runtime.InteropServices.DllImport("recoe13b.dll")> _
    Public Shared Function E13B_ResultLinesCount(ByVal Session As Integer, ByRef Lines As Integer) As Integer
    End Function

    '/*! \fn int	E13B_ResultLineLength(int Session, int Line, int * Length);	*/
    '/*! \brief Gives the length of a recognized line result. 			*/
    <Runtime.InteropServices.DllImport("recoe13b.dll")> _
    Public Shared Function E13B_ResultLineLength(ByVal Session As Integer, ByVal Line As Integer, ByRef Length As Integer) As Integer
    End Function

    '/*! \fn int E13B_ResultLineChars(int Session, int Line, char * Buffer); */
    '/*! \brief Fills the buffer with the recognized line characters. */
    <Runtime.InteropServices.DllImport("recoe13b.dll")> _
    Public Shared Function E13B_ResultLineChars(ByVal Session As Integer, ByVal Line As Integer, ByVal Buffer As System.Text.StringBuilder) As Integer
    End Function

    '/*! \fn int E13B_ResultLineConfidences(int Session, int Line, float * Buffer);
    '/*! \brief Buffer must of the length returned by E13B_ResultLineLength and of type float.	*/
    <Runtime.InteropServices.DllImport("recoe13b.dll")> _
    Public Shared Function E13B_ResultLineConfidences(ByVal Session As Integer, ByVal Line As Integer, ByRef Buffer As Single) As Integer
    End Function

    '/*! \fn int E13B_ResultLineRects(int Session, int Line, E13B_RECT * Buffer); */
    '/*! \brief Buffer must of the length returned by E13B_ResultLineLength and of type E13B_RECT.	*/
    <Runtime.InteropServices.DllImport("recoe13b.dll")> _
    Public Shared Function E13B_ResultLineRects(ByVal Session As Integer, ByVal Line As Integer, ByRef Buffer As Rect) As Integer
    End Function

    '/*! \fn int	E13B_LoadImage(int Session, const char * FileName); */
    '/*! \brief Load a given BMP or TIFF file into a DIB - match E13B_FreeDIB().	*/
    '/*! \brief This kernel presupposes that only G4 compressed black/White Fax Tiff	*/
    '/*! \brief files are used, since the E13B OCR will only process bilevel images.	*/
    '/*! \note This function is optionally! available in dibutil-lib 	*/
    <Runtime.InteropServices.DllImport("recoe13b.dll")> _
       Public Shared Function E13B_LoadImage(ByVal Session As Integer, ByVal FileName As String) As Integer
    End Function

    '/*! \fn void E13B_FreeImage(int Session, int DIBHandle); */
    '/*! \brief Free any DIB allocated by E13B_LoadImage().    */
    '/*! \brief E13B_FreeImage knows about current DIB in use.	*/
    '/*! \note This function is optionally! available in dibutil-lib 	*/
    <Runtime.InteropServices.DllImport("recoe13b.dll")> _
       Public Shared Sub E13B_FreeImage(ByVal Session As Integer, ByVal DIBHandle As Integer)
    End Sub


    '/*! \fn int E13B_ImportImage(int SessionHandle, int HandleBitmap, int HandlePalette);
    '/*! \brief Import a GDI image.		*/
    '/*! \note This function is optionally! available in dibutil-lib 	*/
    <Runtime.InteropServices.DllImport("recoe13b.dll")> _
       Public Shared Function E13B_ImportImage(ByVal SessionHandle As Integer, ByVal HandleBitmap As Integer, ByVal HandlePalette As Integer) As Integer
    End Function

    '/* Parameter Functions: */
    '/* -------------------- */
    '/*! \fn int	E13B_SetParameter(int Session,int ParameterID, int ParameterValue)	*/
    '/*! \brief Set various engine parameters.						*/
    <Runtime.InteropServices.DllImport("recoe13b.dll")> _
    Public Shared Function E13B_SetParameter(ByVal Session As Integer, ByVal ParameterID As Integer, ByVal ParameterValue As Integer) As Integer
    End Function


    ''' <summary>
    ''' Passed ByRef as the first element of a caller array to E13B_ResultLineRects, which fills one
    ''' Rect per character. The fields are laid out in declared order as four 4-byte Integers, 16
    ''' bytes per entry, so a line of length 10 needs an array of 10 Rects, 160 bytes. Keep this
    ''' field order and type, or the native side writes coordinates into the wrong fields.
    ''' </summary>
    Public Structure Rect
        Public Top As Integer
        Public Left As Integer
        Public Right As Integer
        Public Bottom As Integer

    End Structure
End Class
