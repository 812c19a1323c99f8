''' <summary>
''' Reads the image file named on the command line with the parser its extension names (.hex Intel
''' HEX, .jos JOS container, .cyacd Cypress, .tea encrypted TEA, .bin LOGIClink) and prints the
''' result code and the parser's report.
''' </summary>
Module Program

   Function Main(args As String()) As Integer
      If args.Length < 1 Then
         Console.WriteLine("usage: GarroVikFlashTool.Example.exe <image file>")
         Return 2
      End If
      Dim oParser As IHexFileParser
      Select Case Path.GetExtension(args(0)).ToLowerInvariant()
         Case ".jos" : oParser = New clsJosFileParser()
         Case ".cyacd" : oParser = New clsCypressParser()
         Case ".tea" : oParser = New clsTeaHexFileParser()
         Case ".bin" : oParser = New clsLOGIClinkHexFileParser()
         Case Else : oParser = New clsIntelHexFileParser()
      End Select
      Dim eResult As enCommunicationErrors = oParser.readHexFile(args(0))
      Console.WriteLine("Result: " & eResult.ToString())
      Console.WriteLine(oParser.ToString())
      Return If(eResult = enCommunicationErrors.OK, 0, 1)
   End Function

End Module
