// Stand-in for mshtml, Internet Explorer's interop types, which this machine does not have.
// Compile-time only: only the members that the find bar calls. Mono's HtmlDocument.DomDocument
// throws NotSupportedException, so nothing hands out these types at run time here.
namespace mshtml
{
    public interface IHTMLDocument2
    {
        IHTMLSelectionObject selection { get; }
    }

    public interface IHTMLSelectionObject
    {
        object createRange();
    }

    public interface IHTMLTxtRange
    {
        void collapse(bool Start);
        bool findText(string String, int count, int Flags);
        void select();
    }
}
