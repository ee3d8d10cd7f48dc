/*
 * Declares two enums whose first member, None, is their default value.
 */
namespace DiagramDesigner
{
    public enum ConnectorOrientation
    {
        None,
        Left,
        Top,
        Right,
        Bottom
    }
    public enum ArrowSymbol
    {
        None,
        Arrow,
        Diamond,
    }
}
