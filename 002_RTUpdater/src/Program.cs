namespace RTUpdater
{
    // Process start: one update run.
    static class Program
    {
        static void Main() => RTUpdater.Main.Run();
    }
}
