namespace ElroRia.Data.Models
{
    /// <summary>
    /// Defines the Section type of data that is defined on the Sections controller.  
    /// This is a database entity.
    /// </summary>
    public class Section
    {
        public long Id { get; set; }
        public string Code { get; set; }
        public string Name { get; set; }
        public bool IsPrivate { get; set; }
        public bool IsDefault { get; set; }
        public bool IsEnabled { get; set; }
        public string UserGroup { get; set; }

        public override string ToString()
        {
            // For example Name "Main" and Code "M1" give "Main(M1)"; a null part shows as empty.
            return Name + "(" + Code + ")";
        }
    }
}
