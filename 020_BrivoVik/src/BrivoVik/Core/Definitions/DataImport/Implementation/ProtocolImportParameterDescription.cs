/*
 * Describes one import parameter: its description, an optional default value and a
 * TestValidityOfInput delegate that receives the description and the input text and returns a
 * Boolean verdict. The two-argument constructor leaves DefaultValue null, and the delegate is
 * stored as given.
 */
namespace BrivoVik.Core.Definitions.DataImport.Implementation;

public class ProtocolImportParameterDescription : BrivoVik.Core.Definitions.DataImport.Interfaces.IProtocolImportDescription
{
    public delegate Boolean TestValidityOfInput(string aDescription, string anInput);

    public string Description { get; set; }

    public string DefaultValue { get; set; }

    public TestValidityOfInput InputTestFunction { get; set; }

    public ProtocolImportParameterDescription(string aDescription, TestValidityOfInput anInputTestFunction)
    {
        Description = aDescription;
        InputTestFunction = anInputTestFunction;
    }

    public ProtocolImportParameterDescription(string aDescription, string aDefaultValue, TestValidityOfInput anInputTestFunction)
    {
        Description = aDescription;
        DefaultValue = aDefaultValue;
        InputTestFunction = anInputTestFunction;
    }
}
