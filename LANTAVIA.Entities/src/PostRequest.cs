/*
 * Wraps a single payload of any type in its Data property.
 */
namespace LANTAVIA.Entities;

public class PostRequest<T>
{
    /// <summary>
    /// Data has no initialiser, so it holds default(T), which is null for reference types, until it
    /// is set.
    /// </summary>
    public T Data { get; set; }
}
