/*
 * Declares one member, a settable IsSelected flag, for implementers to expose.
 */
namespace DiagramDesigner
{
    public interface ISelectable
    {
        bool IsSelected { get; set; }
    }
}
