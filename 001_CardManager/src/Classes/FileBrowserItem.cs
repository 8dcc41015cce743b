/*
 * Holds five string properties for one listed item; only Name is declared nullable.
 */
namespace CardManager.Classes
{
    public class FileBrowserItem
    {
        public string? Name { get; set; }
        public string Tag {get; set;}
        public string Text {get; set;}
        public string Icon {get; set;}
        public string Tooltip {get; set;}
    }

}
