// Stand-in for DevComponents.AdvTree.NodeConnector (DevComponents AdvTree): the look of the lines that join nodes.
using System.ComponentModel;
using System.Drawing;

namespace DevComponents.AdvTree
{
    [ToolboxItem(false)]
    public class NodeConnector : Component
    {
        public NodeConnector()
        {
        }

        public NodeConnector(int lineWidth, eNodeConnectorType connectorType)
        {
            LineWidth = lineWidth;
            ConnectorType = connectorType;
        }

        public Color LineColor { get; set; } = SystemColors.ControlText;
        public int LineWidth { get; set; } = 1;
        public eNodeConnectorType ConnectorType { get; set; } = eNodeConnectorType.Line;
    }
}
