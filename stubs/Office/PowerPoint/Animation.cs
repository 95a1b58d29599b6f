// Stand-in for PowerPoint's animations (part of the host program): a slide's main sequence and its interactive ones,
// effects in order with their triggers and timing, and the set and scale behaviours the add-in adjusts.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    public class SetEffect
    {
        public MsoAnimProperty Property { get; internal set; }
        public object To { get; set; }
    }

    public class ScaleEffect
    {
        public float ByX { get; set; } = 100;
        public float ByY { get; set; } = 100;
    }

    public class AnimationBehavior
    {
        public MsoAnimType Type { get; internal set; }
        public SetEffect SetEffect { get; } = new SetEffect();
        public ScaleEffect ScaleEffect { get; } = new ScaleEffect();
    }

    public class AnimationBehaviors : IEnumerable
    {
        private readonly List<AnimationBehavior> behaviors = new List<AnimationBehavior>();

        internal AnimationBehaviors(MsoAnimEffect effect)
        {
            if (effect == MsoAnimEffect.msoAnimEffectTransparency)
            {
                behaviors.Add(new AnimationBehavior { Type = MsoAnimType.msoAnimTypeSet, SetEffect = { Property = MsoAnimProperty.msoAnimOpacity, To = "0.5" } });
            }
            else if (effect == MsoAnimEffect.msoAnimEffectGrowShrink)
            {
                behaviors.Add(new AnimationBehavior { Type = MsoAnimType.msoAnimTypeScale, ScaleEffect = { ByX = 150, ByY = 150 } });
            }
            else
            {
                behaviors.Add(new AnimationBehavior { Type = MsoAnimType.msoAnimTypeSet });
            }
        }

        public IEnumerator GetEnumerator()
        {
            return behaviors.GetEnumerator();
        }
    }

    public class Timing
    {
        public MsoAnimTriggerType TriggerType { get; set; }
        public float TriggerDelayTime { get; set; }
        public float Duration { get; set; } = 0.5f;
        public int RepeatCount { get; set; }
        public MsoTriState AutoReverse { get; set; }
        public Shape TriggerShape { get; set; }
    }

    public class Effect
    {
        private readonly Sequence sequence;

        internal Effect(Sequence sequence, Shape shape, MsoAnimEffect effectType, MsoAnimTriggerType trigger)
        {
            this.sequence = sequence;
            Shape = shape;
            EffectType = effectType;
            Timing.TriggerType = trigger;
            Behaviors = new AnimationBehaviors(effectType);
        }

        public Shape Shape { get; private set; }
        public MsoAnimEffect EffectType { get; private set; }
        public MsoTriState Exit { get; set; } = MsoTriState.msoFalse;
        public Timing Timing { get; } = new Timing();
        public AnimationBehaviors Behaviors { get; private set; }
        public int Index { get { return sequence.effects.IndexOf(this) + 1; } }

        public void Delete()
        {
            sequence.effects.Remove(this);
        }

        public void MoveTo(int toPos)
        {
            sequence.effects.Remove(this);
            sequence.effects.Insert(System.Math.Max(0, System.Math.Min(toPos - 1, sequence.effects.Count)), this);
        }

        public void MoveAfter(Effect Effect)
        {
            sequence.effects.Remove(this);
            sequence.effects.Insert(sequence.effects.IndexOf(Effect) + 1, this);
        }

        public void MoveBefore(Effect Effect)
        {
            sequence.effects.Remove(this);
            sequence.effects.Insert(sequence.effects.IndexOf(Effect), this);
        }
    }

    public class Sequence : IEnumerable
    {
        internal readonly List<Effect> effects = new List<Effect>();

        public int Count { get { return effects.Count; } }
        public Effect this[int Index] { get { return effects[Index - 1]; } }

        /// <summary> Adds an effect at the index (from 1; -1 is the end). </summary>
        public Effect AddEffect(Shape Shape, MsoAnimEffect effectId, MsoAnimateByLevel Level = MsoAnimateByLevel.msoAnimateLevelNone,
            MsoAnimTriggerType trigger = MsoAnimTriggerType.msoAnimTriggerOnPageClick, int Index = -1)
        {
            // Level is ignored, so one effect is always added, whereas PowerPoint adds one effect
            // for each paragraph when a paragraph level is asked for.
            Effect effect = new Effect(this, Shape, effectId, trigger);
            effects.Insert(Index < 1 || Index > effects.Count ? effects.Count : Index - 1, effect);
            return effect;
        }

        /// <summary> The first effect that the click starts (click 0: the effects that run when the slide shows). </summary>
        public Effect FindFirstAnimationForClick(int click)
        {
            if (click == 0)
            {
                return effects.Count > 0 && effects[0].Timing.TriggerType != MsoAnimTriggerType.msoAnimTriggerOnPageClick ? effects[0] : null;
            }
            return effects.Where(e => e.Timing.TriggerType == MsoAnimTriggerType.msoAnimTriggerOnPageClick).Skip(click - 1).FirstOrDefault();
        }

        internal int Clicks
        {
            get { return effects.Count(e => e.Timing.TriggerType == MsoAnimTriggerType.msoAnimTriggerOnPageClick); }
        }

        public IEnumerator GetEnumerator()
        {
            return effects.ToList().GetEnumerator();
        }
    }

    public class Sequences
    {
        internal readonly List<Sequence> list = new List<Sequence>();

        /// <summary>
        /// Index is ignored and the new sequence always goes at the end of the list, whereas
        /// PowerPoint inserts it at the position given.
        /// </summary>
        public Sequence Add(int Index = -1)
        {
            Sequence sequence = new Sequence();
            list.Add(sequence);
            return sequence;
        }
    }

    public class TimeLine
    {
        internal TimeLine(Slide slide)
        {
        }

        public Sequence MainSequence { get; } = new Sequence();
        public Sequences InteractiveSequences { get; } = new Sequences();

        internal IEnumerable<Effect> AllEffects()
        {
            return MainSequence.effects.Concat(InteractiveSequences.list.SelectMany(s => s.effects));
        }
    }
}
