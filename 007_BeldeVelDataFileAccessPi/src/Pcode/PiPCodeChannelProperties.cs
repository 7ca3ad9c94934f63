/*
 * Defines a computed channel whose values come from a formula stored as XML rather than from
 * stored samples. The constructor parses the XML into a tree of pcode nodes, gathers every
 * channel-reading leaf of that tree and looks up the unit mapping by name. GetData then evaluates
 * the tree's root on demand. Frequency and SampleCount come from the gathered leaves, not from the
 * root. Parse errors are logged and leave the root null, after which GetData yields null.
 */
using BeldeVel.Core.Units;
using BeldeVel.DataFileAccess.Core.Interfaces;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;

namespace BeldeVel.DataFileAccess.Pi.Pcode
{
    internal class PiPcodeChannelProperties : IPiChannel
    {
        private string name = "";
        private BeldeVel.DataFileAccess.Core.eChannelDataType dataType;
        PiUnitMapping? unitMapping;
        IPcodeNode? rootNode;
        /// <summary>
        /// Set from the root element's LinkTime attribute by exact name match; stays null if the
        /// attribute is absent or no channel matches.
        /// </summary>
        IPiChannel? linkTimeChannel = null;
        /// <summary>
        /// Filled by GetChannelNodes after parsing and holds each channel leaf in traversal order.
        /// </summary>
        List<PcodeChannelNode> allChannelNodes = new List<PcodeChannelNode>(); 


        public PiPcodeChannelProperties(string channelName,
                                        string unit,
                                        eDataFormat dataFormat,
                                        string xml,
                                        List<IPiChannel> piChannels)
        {
            this.Name = channelName;

            this.DataType = PiChannelProperties.GetDataTypeFromPiDataType(dataFormat);

            // Parsing runs before the unit lookup, and failures inside it are caught, so
            // construction still completes.
            this.ProcessXML(xml,piChannels);

            unitMapping = PiUnitMapper.GetPCodeUnitMappingByName(unit);

        }

        private static BeldeVel.Core.NETStandard.Logging.ExtendedLogger logger = NLog.LogManager.LogFactory.GetCurrentClassLogger<BeldeVel.Core.NETStandard.Logging.ExtendedLogger>();

        public string Name
        {
            get => name; set => name = value;
        }

        public BeldeVel.DataFileAccess.Core.eChannelDataType DataType
        {
            get => dataType; set => dataType = value;
        }

        public int Frequency
        {
            get
            {
                // Scalar leaves are ignored. With no vector leaf the channel reports int.MaxValue,
                // the same no-rate marker the nodes use; leaves at 10 and 50 give 50.
                var nodes = AllChannelNodes.Where(a => a.DataStructure == ePIFunctionDataStructure.Vector);
                if (!nodes.Any()) return int.MaxValue;
                return nodes.Max(a => a.Frequency);
            }
        }

        public int SampleCount
        {
            get
            {
                // The largest sample count among vector leaves, or int.MaxValue when there are
                // none.
                var nodes = AllChannelNodes.Where(a => a.DataStructure == ePIFunctionDataStructure.Vector);
                if (!nodes.Any()) return int.MaxValue;
                return nodes.Max(a => a.SampleCount);
            }
        }

        public eDimension Dimension
        {
            get { return unitMapping.HHDimension; }
        }

        public string Unit { get { return unitMapping.HHUnit; } }

        public bool HasData()
        {
            // Always true, since values are computed rather than stored; GetData may still return
            // null.
            return true;
        }

        public IPcodeNode? RootNode
        {
            get { return rootNode; }
        }

        public List<PcodeChannelNode> AllChannelNodes
        {
            get { return allChannelNodes; }
        }

        #region Getting the channels node

        /// <summary>
        /// Walks the tree depth first. Constants add nothing, and channel leaves are added and end
        /// their branch; other node types recurse into their children. Operator nodes visit the
        /// right child before the left, so the list is not in the formula's reading order. Any node
        /// type not listed throws.
        /// </summary>
        private void GetChannelNodes(List<PcodeChannelNode> list, IPcodeNode node)
        {
            if (node is PcodeConstantNode) return;

            PcodeChannelNode? channelNode = node as PcodeChannelNode;
            if (channelNode != null)
            {
                list.Add(channelNode);
                return;
            }

            PcodeOperatorNode? operatorNode = node as PcodeOperatorNode;
            if (operatorNode != null)
            {
                GetChannelNodes(list, operatorNode.Right);
                GetChannelNodes(list, operatorNode.Left);
                return;
            }

            PcodePolinomialNode? polyNode = node as PcodePolinomialNode;
            if (polyNode != null)
            {
                GetChannelNodes(list, polyNode.ValuesNode);
                return;
            }

            PcodeIfNode? ifNode = node as PcodeIfNode;
            if (ifNode != null)
            {
                GetChannelNodes(list, ifNode.Condition);
                GetChannelNodes(list, ifNode.TrueNode);
                GetChannelNodes(list, ifNode.FalseNode);
                return;
            }

            PcodeAbsNode? absNode = node as PcodeAbsNode;
            if (absNode != null)
            {
                GetChannelNodes(list, absNode.Values);
                return;
            }

            PcodeInterpolationNode? interPNode = node as PcodeInterpolationNode;
            if (interPNode != null)
            {
                // Only the input node is searched, because the interpolation tables are plain
                // numbers.
                GetChannelNodes(list, interPNode.ValueNode);
                return;
            }
            throw new Exception("Unknown node type was not handled!");
        }
        #endregion

        private void ProcessXML(string xml, List<IPiChannel> piChannels)
        {
            try
            {
                // Expects a root element, optionally with LinkTime, whose first child node is the
                // formula's top element. The cast throws if that first node is not an element, and
                // the catch handles that.
                XElement xmlFile = XDocument.Parse(xml).Root;
                XElement doc = (XElement)xmlFile.Nodes().First();

                var linkTimeAttribute = xmlFile.Attribute("LinkTime");
                if (linkTimeAttribute != null)
                {
                    linkTimeChannel = piChannels.FirstOrDefault(c => c.Name == linkTimeAttribute.Value);
                }

                // The tree must be built before channel leaves can be gathered from it.
                rootNode = CreateNode(doc);
                GetChannelNodes(AllChannelNodes, RootNode);
            }
            catch (Exception e)
            {
                // Logged at Info level. AllChannelNodes keeps whatever was gathered before the
                // failure.
                logger.Info(e, "XMLParcing", $"Error while parcing TPIPcodeChannelProperties Formular {e.Message}", []);
                rootNode = null;
            }
        }

        #region PCode transformation from XML to tree

        /// <summary>
        /// Dispatches on the element's ID attribute. Each helper builds its children the same way,
        /// so the XML nesting becomes the tree. A missing or unknown ID throws.
        /// </summary>
        private IPcodeNode CreateNode(XElement element)
        {
            var id = element.Attribute("ID").Value;

            switch (id)
            {
                // Numbers in the XML are parsed with the invariant culture.
                case "Num": return new PcodeConstantNode(double.Parse(element.Attribute("Value").Value, CultureInfo.InvariantCulture));
                case "ChannelValue": return new PcodeChannelNode(element.Attribute("ChannelName").Value);
                case "Abs": return CreateAbsNode(element);
                case "Add":
                case "Mul":
                case "Sub":
                case "Div":
                case "Or":
                case "And":
                case "Equ":
                case "Gre":
                case "GEq":
                case "Les":
                case "LEq":
                case "RShift":
                case "LShift":
                    // All binary operators share one builder, which maps the ID to an operator.
                    return CreateNode(id, element);
                case "If":
                    return CreateIfNode(element);
                case "Poly":
                    return CreatePolynomialNode(element);
                case "Interpolate":
                    return CreateInterpolationNode(element);
                case "Sqr":
                    // Sqr becomes Power with a constant exponent of 0.5, so 9 gives 3; Pow reads
                    // its exponent from a second child.
                    return CreateSquareNode(element, true);
                case "Pow":
                    return CreateSquareNode(element, false);
            }
            throw new Exception("PCode formular not supported: " + id);
        }

        private PcodeInterpolationNode? CreateInterpolationNode(XElement element)
        {
            var children = element.Elements().ToList();
            // The first child wraps the input formula. The second carries the input table in its
            // ClassId attribute and, two levels down, an element whose ID picks the extrapolation
            // mode and whose ClassId holds the output table.
            var valueNode = CreateNode(children[0].Elements().First());
            var outputValuesNode = children[1].Elements().First().FirstNode as XElement;
            var extra = outputValuesNode.Attribute("ID").Value;
            var extrapolation = eExtrapolationType.Extrapolate;
            // Any ID other than the two named keeps the default Extrapolate.
            switch (extra)
            {
                case "Interpolation":
                    extrapolation = eExtrapolationType.Interpolate; break;
                case "Hold":
                    extrapolation = eExtrapolationType.Hold; break;
            }
            var outputValue = outputValuesNode.Attribute("ClassId").Value;
            var outputValues = ParceDoubleFromString(outputValue);
            var inputValues = ParceDoubleFromString(children[1].Attribute("ClassId").Value);

            return new PcodeInterpolationNode(valueNode, extrapolation, outputValues, inputValues);
        }

        private PcodePolinomialNode CreatePolynomialNode(XElement element)
        {
            // Coefficients are semicolon-separated, lowest power first, the order in which
            // PcodePolinomialNode evaluates them. Unlike ParceDoubleFromString, an unparsable
            // entry throws, so a trailing separator as in "1;2;" fails on the empty last entry.
            string[] values = element.Attribute("Values").Value.Split(";");
            List<double> coefficients = new List<double>();
            foreach (var val in values)
            {
                if (double.TryParse(val, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out double coeff))
                {
                    coefficients.Add(coeff);
                }
                else
                {
                    throw new Exception("Error while parcing polinomial coefficient in PCode " + val);
                }
            }

            var firstChild = element.Elements().FirstOrDefault();
            if (firstChild == null)
            {
                throw new Exception("Polinomial is missing a children containing the data");
            }
            var dataChild = CreateNode(firstChild);
            return new PcodePolinomialNode(coefficients, dataChild);
        }

        private PcodeIfNode CreateIfNode(XElement element)
        {
            var ifElement = element.Elements().FirstOrDefault();
            if (ifElement == null)
            {
                throw new Exception("If node is missing a condition");
            }

            // The If element's first child wraps three elements, taken in order as condition, true
            // branch and false branch; fewer than three throws.
            var children = ifElement.Elements().ToList();
            var condition = CreateNode(children[0]);
            var trueNode = CreateNode(children[1]);
            var faleNode = CreateNode(children[2]);
            return new PcodeIfNode(condition, trueNode, faleNode);
        }

        private PcodeOperatorNode CreateNode(string value, XElement element)
        {
            ePcodeOperator calculation;
            switch (value)
            {
                case "Add": calculation = ePcodeOperator.Addition; break;
                case "Mul": calculation = ePcodeOperator.Multiplication; break;
                case "Sub": calculation = ePcodeOperator.Subtraction; break;
                case "Div": calculation = ePcodeOperator.Division; break;
                case "Or": calculation = ePcodeOperator.LogicalOr; break;
                case "And": calculation = ePcodeOperator.LogicalAnd; break;
                case "Equ": calculation = ePcodeOperator.Compare; break;
                case "Gre": calculation = ePcodeOperator.GreaterThan; break;
                case "GEq": calculation = ePcodeOperator.GreaterEqual; break;
                case "Les": calculation = ePcodeOperator.LowerThan; break;
                case "LEq": calculation = ePcodeOperator.LowerEqual; break;
                case "RShift": calculation = ePcodeOperator.ArimeticShiftRight; break;
                case "LShift": calculation = ePcodeOperator.ArimeticShiftLeft; break;
                default:
                    throw new Exception("Unknown operator in operator node " + value);
            }
            // The operands are the element's direct children: the first is left, the second is
            // right, and extra children are ignored.
            var children = element.Elements().ToList();
            var leftChild = CreateNode(children[0]);
            var rightChild = CreateNode(children[1]);

            return new PcodeOperatorNode(leftChild, rightChild, calculation);
        }

        private PcodeOperatorNode? CreateSquareNode(XElement element, bool squareRoot = true)
        {
            // Unlike the operator builder, this one reads the operands one level down, inside a
            // wrapper element; with no wrapper it returns null.
            var operatorElement = element.Elements().FirstOrDefault();
            if (operatorElement == null)
            {
                return null;
            }

            var children = operatorElement.Elements().ToList();

            var leftNode = CreateNode(children[0]);
            IPcodeNode rightNode = new PcodeConstantNode(0.5);
            if (!squareRoot)
            {
                rightNode = CreateNode(children[1]);
            }
            return new PcodeOperatorNode(leftNode, rightNode, ePcodeOperator.Power);
        }

        #region Auxillary functions
        /// <summary>
        /// Space-separated numbers in the invariant culture. Tokens that do not parse are dropped
        /// silently, so "1  2 x 3" gives [1, 2, 3].
        /// </summary>
        private List<double> ParceDoubleFromString(string text)
        {
            var outputValues = new List<double>();
            var values = text.Split(' ');
            foreach (var number in values)
            {
                // AllowThousands lets "1,000" parse as 1000.
                if (double.TryParse(number, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out double val))
                {
                    outputValues.Add(val);
                }
            }
            return outputValues;
        }

        /// <summary>
        /// Uses the same wrapper layout, so the operand is the first child of the first child. No
        /// wrapper returns null, and a wrapper with no child throws.
        /// </summary>
        private PcodeAbsNode? CreateAbsNode(XElement element)
        {
            var firstOperator = element.Elements().FirstOrDefault();
            if (firstOperator == null)
            {
                return null;
            }
            var firstChild = firstOperator.Elements().FirstOrDefault();
            if (firstChild == null)
            {
                throw new Exception("Math function node does not have a child node for calculation");
            }

            var calculationNode = CreateNode(firstChild);

            return new PcodeAbsNode(calculationNode);
        }
        #endregion

        #endregion

        public IEnumerable<double?>? GetData(PiDataFile dataFile, System.IO.BinaryReader binaryReader, double startTime, double duration)
        {
            // Evaluates the whole tree for the requested window and yields null when parsing
            // failed.
            return rootNode?.GetData(dataFile,binaryReader,startTime, duration);
        }
    }
}
