namespace App.Sync
{
    /// <summary>A listener on the port that Update finishes: afterwards it handles nothing more.</summary>
    public interface IUpdatable
    {
        void Update();
    }
}
