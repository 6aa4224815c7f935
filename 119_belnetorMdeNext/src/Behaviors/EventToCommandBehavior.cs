namespace belnetor.Mde.Next.Behaviors
{
    /// <summary>Runs Command when the named event of the element fires (the toolkit's behaviour).</summary>
    public class EventToCommandBehavior : Xamarin.CommunityToolkit.Behaviors.EventToCommandBehavior
    {
    }
}
