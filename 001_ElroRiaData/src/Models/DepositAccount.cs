/*
 * Links an account string to a customer and optionally the loaded customer object.
 */
namespace ElroRia.Data.Models
{
    public class DepositAccount
    {
        public long? Id { get; set; }

        public long? CustomerId { get; set; }

        public string Account { get; set; }

        public Customer Customer { get; set; }

        public int? IclFormatType { get; set; }
    }
}
