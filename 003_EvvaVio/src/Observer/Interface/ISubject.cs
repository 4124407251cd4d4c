namespace EvvaVio.Observer.Interface
{
    public interface ISubject
    {
        void Attach(IObserver observer);

        void Detach(IObserver observer);
    }
}
