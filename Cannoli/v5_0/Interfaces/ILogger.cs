namespace Cannoli.v5_0.Interfaces
{
    public interface ILogger
    {
    }
}
