/*
 * Declares a read-only Guid ID plus settable ParentID and IsGroup members.
 */
using System;


namespace DiagramDesigner
{
    public interface IGroupable
    {
        Guid ID { get; }
        Guid ParentID { get; set; }
        bool IsGroup { get; set; }
    }
}
