// Stand-in for the ScriptLab effect (namespace jalbevio.effects.scriptlab): a script is a list of
// steps, each an effect by name with its settings by name, and ScriptLab renders them in order.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Reflection;
using PaintDotNet;
using PaintDotNet.Effects;

namespace jalbevio.effects.scriptlab
{
    /// <summary>What ScriptLab tells the window that runs it about its progress.</summary>
    public interface IScriptLabDialog
    {
        void SetProgressBarMaximum(int Maximum);
        void SetProgressBarValue(int Value);
        void ResetProgressBarValue();
        void IncrementProgressBarValue();
        bool UserPressedOK { get; }
    }

    /// <summary>One step of a script: the effect's name and its settings by name.</summary>
    [Serializable]
    public class ScriptStep
    {
        public string Effect;
        public Dictionary<string, object> Values = new Dictionary<string, object>();
    }

    /// <summary>A script: its steps in order. Saved with BinaryFormatter, as .sls files.</summary>
    [Serializable]
    public class ScriptLabScript
    {
        public List<ScriptStep> Steps = new List<ScriptStep>();

        /// <summary>Adds a step: the effect's name, then pairs of a setting's name and its value.</summary>
        public void Add(string effect, params object[] namesAndValues)
        {
            ScriptStep step = new ScriptStep();
            step.Effect = effect;
            for (int i = 0; i + 1 < namesAndValues.Length; i += 2)
                step.Values[(string)namesAndValues[i]] = namesAndValues[i + 1];
            Steps.Add(step);
        }
    }

    public class ConfigToken : EffectConfigToken
    {
        public ScriptLabScript script;
        public Dictionary<string, Type> effects;

        public override object Clone()
        {
            return MemberwiseClone();
        }
    }

    public class ConfigDialog
    {
        /// <summary>Effect types by name: the editor's built-in effects and the plug-ins in this folder.</summary>
        public Dictionary<string, Type> AvailableEffects
        {
            get { return Effect.FindEffects(Path.GetDirectoryName(typeof(ConfigDialog).Assembly.Location)); }
        }
    }

    public class ScriptLab : Effect
    {
        public ScriptLab() : base("ScriptLab", null, null, EffectFlags.None) { }

        public IScriptLabDialog Dialog { get; set; }

        /// <summary>
        /// Runs the script's steps in order over the rectangles, each reading what the one before
        /// wrote; source and destination may be one surface.
        /// </summary>
        public override void Render(EffectConfigToken parameters, RenderArgs dstArgs, RenderArgs srcArgs, Rectangle[] rois, int startIndex, int length)
        {
            ConfigToken token = (ConfigToken)parameters;
            UnaryPixelOps.Identity copy = new UnaryPixelOps.Identity();
            Rectangle[] all = { srcArgs.Bounds };
            Surface current = new Surface(srcArgs.Size), next = new Surface(srcArgs.Size);
            copy.Apply(current, srcArgs.Surface, all, 0, 1);
            if (Dialog != null)
            {
                Dialog.SetProgressBarMaximum(token.script.Steps.Count);
                Dialog.SetProgressBarValue(0);
            }
            foreach (ScriptStep step in token.script.Steps)
            {
                Effect effect = (Effect)Activator.CreateInstance(token.effects[step.Effect]);
                effect.EnvironmentParameters = EnvironmentParameters;
                EffectConfigToken stepToken = TokenFor(effect, step.Values);
                copy.Apply(next, current, all, 0, 1);
                RenderArgs nextArgs = new RenderArgs(next), currentArgs = new RenderArgs(current);
                effect.SetRenderInfo(stepToken, nextArgs, currentArgs);
                effect.Render(stepToken, nextArgs, currentArgs, rois, startIndex, length);
                Surface done = next;
                next = current;
                current = done;
                if (Dialog != null) Dialog.IncrementProgressBarValue();
            }
            copy.Apply(dstArgs.Surface, current, rois, startIndex, length);
            current.Dispose();
            next.Dispose();
        }

        /// <summary>
        /// The effect's default token (a property-based effect's default properties, else the one
        /// its config dialog starts with) with the step's values set on it.
        /// </summary>
        private static EffectConfigToken TokenFor(Effect effect, Dictionary<string, object> values)
        {
            if (effect is PropertyBasedEffect)
            {
                PropertyBasedEffectConfigToken properties = new PropertyBasedEffectConfigToken(((PropertyBasedEffect)effect).CreatePropertyCollection());
                foreach (KeyValuePair<string, object> value in values)
                    properties.SetPropertyValue(value.Key, value.Value);
                return properties;
            }
            EffectConfigDialog dialog = effect.CreateConfigDialog();
            EffectConfigToken token = dialog == null ? null : dialog.EffectToken;
            if (dialog != null) dialog.Dispose();
            foreach (KeyValuePair<string, object> value in values)
            {
                FieldInfo field = token.GetType().GetField(value.Key);
                if (field == null) throw new ArgumentException(effect.Name + " has no setting named " + value.Key);
                field.SetValue(token, Convert.ChangeType(value.Value, field.FieldType));
            }
            return token;
        }
    }
}
