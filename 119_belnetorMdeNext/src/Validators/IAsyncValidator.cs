using System.Threading.Tasks;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;

namespace belnetor.Mde.Next.Validators
{
    /// <summary>A rule checked against the document being captured (ValidationProcessor).</summary>
    public interface IAsyncValidator<T>
    {
        Task<ValidationMessage> ValidateAsync(MdeBelegBuilderBase mdeBuilder, T item);
    }
}
