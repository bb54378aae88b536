// Stands in for the engine (UnityEngine): objects that compare equal to null once destroyed,
// game objects in a hierarchy with components, rect transforms laid out by anchors and offsets
// in one plane, Instantiate that deep-copies, Destroy at the end of the frame, and a frame loop
// that calls Start and Update on the active components. Nothing is drawn.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Il2CppInterop.Runtime.Injection;
using Il2CppInterop.Runtime.InteropTypes.Arrays;

namespace UnityEngine
{
    [Flags]
    public enum HideFlags
    {
        None = 0, HideInHierarchy = 1, HideInInspector = 2, DontSaveInEditor = 4, NotEditable = 8,
        DontSaveInBuild = 16, DontUnloadUnusedAsset = 32, DontSave = 52, HideAndDontSave = 61,
    }

    public class Object
    {
        internal static readonly List<Object> Live = new();
        internal bool Destroyed;

        public Object() { Live.Add(this); }
        public Object(IntPtr pointer) : this() { }

        public virtual string name { get; set; } = "";
        public HideFlags hideFlags { get; set; }

        public static bool operator ==(Object a, Object b)
        {
            bool aNull = a is null || a.Destroyed, bNull = b is null || b.Destroyed;
            return aNull || bNull ? aNull && bNull : ReferenceEquals(a, b);
        }

        public static bool operator !=(Object a, Object b) => !(a == b);

        public static T Instantiate<T>(T original) where T : Object => Instantiate(original, null);

        public static T Instantiate<T>(T original, Transform parent) where T : Object
        {
            switch (original)
            {
                case GameObject go:
                    var map = new Dictionary<Object, Object>();
                    // Unity appends "(Clone)" to the copied root's name; here the copy keeps the
                    // original name.
                    var copy = Copy(go, map);
                    foreach (var pair in map) Relink(pair.Value, map);
                    if (parent != null) copy.transform.SetParent(parent, false);
                    return (T)(Object)copy;
                case Component c:
                    var clone = Instantiate(c.gameObject, parent);
                    return (T)(Object)clone.components[c.gameObject.components.IndexOf(c)];
                default:
                    return (T)original.Raw();
            }
        }

        public static void Destroy(Object obj)
        {
            if (obj != null) Loop.Doomed.Add(obj);
        }

        public static void DestroyImmediate(Object obj)
        {
            if (obj != null) obj.Kill();
        }

        /// <summary>There are no scenes to unload here, so everything already outlives them.</summary>
        public static void DontDestroyOnLoad(Object target) { }

        internal Object Raw()
        {
            // Every field is cloned here, non-serialized ones included, while Unity's Instantiate
            // copies only serialized fields.
            var copy = (Object)MemberwiseClone();
            copy.Destroyed = false;
            Live.Add(copy);
            return copy;
        }

        /// <summary>Marked now; the frame loop drops it from the live objects at the end of the frame.</summary>
        internal virtual void Kill() => Destroyed = true;

        private static GameObject Copy(GameObject from, Dictionary<Object, Object> map)
        {
            var to = (GameObject)from.Raw();
            to.components = new List<Component>();
            map[from] = to;
            foreach (var c in from.components)
            {
                var cc = (Component)c.Raw();
                cc.go = to;
                if (cc is Transform t) { t.children = new List<Transform>(); t.parent = null; }
                if (cc is MonoBehaviour b) b.Started = false;
                to.components.Add(cc);
                map[c] = cc;
            }
            foreach (var child in from.transform.children)
            {
                var copy = Copy(child.gameObject, map);
                copy.transform.parent = to.transform;
                to.transform.children.Add(copy.transform);
            }
            return to;
        }

        /// <summary>References into the copied tree are pointed at the copies; events and lists are copied.</summary>
        private static void Relink(Object obj, Dictionary<Object, Object> map)
        {
            if (obj is not Component) return;
            for (var type = obj.GetType(); type != typeof(Component); type = type.BaseType)
            {
                foreach (var f in type.GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
                {
                    if (f.DeclaringType == typeof(Transform)) continue;
                    var value = f.GetValue(obj);
                    if (value is Object o && map.TryGetValue(o, out var copy)) f.SetValue(obj, copy);
                    else if (value is Events.UnityEventBase e) f.SetValue(obj, e.Copy());
                    else if (value is IList list && !value.GetType().IsArray)
                    {
                        var fresh = (IList)Activator.CreateInstance(value.GetType());
                        foreach (var item in list) fresh.Add(item is Object io && map.TryGetValue(io, out var ic) ? ic : item);
                        f.SetValue(obj, fresh);
                    }
                }
            }
        }
    }

    public sealed class GameObject : Object
    {
        internal List<Component> components = new();
        private bool _active = true;

        public GameObject() : this("New Game Object") { }

        public GameObject(string name)
        {
            this.name = name;
            components.Add(new Transform { go = this });
        }

        public int layer { get; set; }
        public Transform transform => (Transform)components[0];
        public bool activeSelf => _active;
        public bool activeInHierarchy => _active && (transform.parent == null || transform.parent.gameObject.activeInHierarchy);

        /// <summary>
        /// Only the flag changes; Unity would also call OnEnable or OnDisable on the object's
        /// behaviours.
        /// </summary>
        public void SetActive(bool value) => _active = value;

        public T AddComponent<T>() where T : Component
        {
            var type = typeof(T);
            if (type == typeof(RectTransform))
            {
                var old = transform;
                var rect = new RectTransform { go = this, parent = old.parent, children = old.children };
                if (old.parent != null) old.parent.children[old.parent.children.IndexOf(old)] = rect;
                foreach (var child in rect.children) child.parent = rect;
                components[0] = rect;
                old.Destroyed = true;
                return (T)(Component)rect;
            }

            Component c;
            if (type.GetConstructor(Type.EmptyTypes) != null) c = (Component)Activator.CreateInstance(type);
            else if (ClassInjector.Registered.Contains(type)) c = (Component)Activator.CreateInstance(type, IntPtr.Zero);
            else throw new InvalidOperationException($"{type.Name} is not registered with Il2Cpp");
            // Unity calls Awake at once when a behaviour is added to an active object; here
            // nothing runs until Start in the next Loop.Run.
            c.go = this;
            components.Add(c);
            return (T)c;
        }

        public T GetComponent<T>() => components.OfType<T>().FirstOrDefault();

        public T GetComponentInChildren<T>(bool includeInactive = false) => GetComponentsInChildren<T>(includeInactive).FirstOrDefault();

        public T[] GetComponentsInChildren<T>(bool includeInactive = false)
        {
            if (!includeInactive && !activeInHierarchy) return Array.Empty<T>();
            return components.OfType<T>()
                .Concat(transform.children.SelectMany(c => c.gameObject.GetComponentsInChildren<T>(includeInactive)))
                .ToArray();
        }

        internal override void Kill()
        {
            // Unity sends OnDestroy to the destroyed behaviours; nothing is called on them here.
            foreach (var child in transform.children.ToList()) child.gameObject.Kill();
            foreach (var c in components) c.Destroyed = true;
            transform.parent?.children.Remove(transform);
            Destroyed = true;
        }
    }

    public class Component : Object
    {
        internal GameObject go;

        public Component() { }
        public Component(IntPtr pointer) : base(pointer) { }

        public override string name { get => go?.name ?? ""; set => go.name = value; }
        public GameObject gameObject => go;
        public Transform transform => go.transform;

        public T GetComponent<T>() => go.GetComponent<T>();
        public T GetComponentInChildren<T>(bool includeInactive = false) => go.GetComponentInChildren<T>(includeInactive);
        public T[] GetComponentsInChildren<T>(bool includeInactive = false) => go.GetComponentsInChildren<T>(includeInactive);

        internal override void Kill()
        {
            // Unity refuses to destroy a Transform on its own and logs an error; here the whole
            // game object is destroyed.
            if (this is Transform) { go.Kill(); return; }
            go?.components.Remove(this);
            Destroyed = true;
        }
    }

    public class Behaviour : Component
    {
        public Behaviour() { }
        public Behaviour(IntPtr pointer) : base(pointer) { }
    }

    public class MonoBehaviour : Behaviour
    {
        internal bool Started;

        public MonoBehaviour() { }
        public MonoBehaviour(IntPtr pointer) : base(pointer) { }
    }

    public class ScriptableObject : Object
    {
    }

    public class Transform : Component
    {
        internal Transform parent;
        internal List<Transform> children = new();

        public Quaternion localRotation { get; set; } = Quaternion.identity;
        public Vector3 localScale { get; set; } = Vector3.one;
        public int childCount => children.Count;

        public Transform GetChild(int index) => children[index];

        public void SetParent(Transform p, bool worldPositionStays = true)
        {
            // worldPositionStays is ignored and the offsets are kept, as Unity does only when it
            // is false.
            this.parent?.children.Remove(this);
            this.parent = p;
            p?.children.Add(this);
        }

        /// <summary>A slash path of child names, inactive children included.</summary>
        public Transform Find(string path)
        {
            Transform at = this;
            foreach (var part in path.Split('/'))
            {
                at = at.children.FirstOrDefault(c => c.name == part);
                if (at == null) return null;
            }
            return at;
        }

        /// <summary>Where the origin of this transform's space lies on the screen plane.</summary>
        internal virtual Vector3 Origin => parent?.Origin ?? Vector3.zero;

        /// <summary>
        /// Only the shift of the origin is undone; Unity also undoes rotation and scale, which this
        /// and GetWorldCorners ignore.
        /// </summary>
        public Vector3 InverseTransformPoint(Vector3 position) => position - Origin;
    }

    /// <summary>
    /// Laid out in its parent's rect: the anchors are fractions of it, the offsets are added to them.
    /// Its own space is centred on its middle. An object that is not shown has no size.
    /// </summary>
    public sealed class RectTransform : Transform
    {
        public Vector2 anchorMin { get; set; } = new(0.5f, 0.5f);
        public Vector2 anchorMax { get; set; } = new(0.5f, 0.5f);
        public Vector2 offsetMin { get; set; }
        public Vector2 offsetMax { get; set; }

        public Vector2 sizeDelta
        {
            get => offsetMax - offsetMin;
            // With no pivot, the size grows around the centre, which matches Unity only for its
            // default pivot of (0.5, 0.5).
            set { var at = anchoredPosition; offsetMin = at - value * 0.5f; offsetMax = at + value * 0.5f; }
        }

        public Vector2 anchoredPosition
        {
            get => (offsetMin + offsetMax) * 0.5f;
            set { var d = value - anchoredPosition; offsetMin += d; offsetMax += d; }
        }

        /// <summary>The box in the parent's space.</summary>
        private Rect Box
        {
            get
            {
                var p = parent is RectTransform r ? r.rect : default;
                float x0 = p.xMin + anchorMin.x * p.width + offsetMin.x, x1 = p.xMin + anchorMax.x * p.width + offsetMax.x;
                float y0 = p.yMin + anchorMin.y * p.height + offsetMin.y, y1 = p.yMin + anchorMax.y * p.height + offsetMax.y;
                return new Rect(x0, y0, x1 - x0, y1 - y0);
            }
        }

        public Rect rect
        {
            get
            {
                // Unity gives an inactive object its rect as usual; here it is empty, which also
                // collapses every box laid out in it.
                if (!gameObject.activeInHierarchy) return default;
                var box = Box;
                return new Rect(-box.width / 2, -box.height / 2, box.width, box.height);
            }
        }

        internal override Vector3 Origin
        {
            get
            {
                var box = Box;
                return (parent?.Origin ?? Vector3.zero) + new Vector3(box.x + box.width / 2, box.y + box.height / 2, 0);
            }
        }

        public void GetWorldCorners(Il2CppStructArray<Vector3> fourCornersArray)
        {
            var r = rect;
            var o = Origin;
            fourCornersArray[0] = o + new Vector3(r.xMin, r.yMin, 0);
            fourCornersArray[1] = o + new Vector3(r.xMin, r.yMax, 0);
            fourCornersArray[2] = o + new Vector3(r.xMax, r.yMax, 0);
            fourCornersArray[3] = o + new Vector3(r.xMax, r.yMin, 0);
        }
    }

    public static class Resources
    {
        public static T[] FindObjectsOfTypeAll<T>() where T : Object => Object.Live.OfType<T>().Where(o => !o.Destroyed).ToArray();
    }

    public static class Time
    {
        public static int frameCount { get; internal set; }
        public static float unscaledTime { get; internal set; }
    }

    /// <summary>
    /// The engine's frame loop: each frame calls Start once and then Update on every component of
    /// every active object, then destroys what Destroy was given during the frame.
    /// </summary>
    public static class Loop
    {
        /// <summary>
        /// unscaledTime advances by this fixed half second each frame, not by real time as in
        /// Unity.
        /// </summary>
        public const float FrameSeconds = 0.5f;
        internal static readonly List<Object> Doomed = new();
        private static readonly Dictionary<(Type, string), MethodInfo> Methods = new();

        public static void Run(int frames = 1)
        {
            for (int i = 0; i < frames; i++)
            {
                Time.frameCount++;
                Time.unscaledTime += FrameSeconds;
                var behaviours = Object.Live.OfType<MonoBehaviour>()
                    .Where(b => !b.Destroyed && b.gameObject.activeInHierarchy).ToList();
                foreach (var b in behaviours)
                {
                    if (b == null) continue;
                    // Unity also sends Awake, OnEnable and LateUpdate and skips disabled
                    // behaviours; Behaviour has no enabled flag here.
                    if (!b.Started) { b.Started = true; Call(b, "Start"); }
                    Call(b, "Update");
                }
                foreach (var o in Doomed.ToList()) if (o != null) o.Kill();
                Doomed.Clear();
                Object.Live.RemoveAll(o => o.Destroyed);
            }
        }

        private static void Call(MonoBehaviour b, string method)
        {
            var key = (b.GetType(), method);
            if (!Methods.TryGetValue(key, out var m))
            {
                for (var t = b.GetType(); m == null && t != null; t = t.BaseType)
                    m = t.GetMethod(method, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly, null, Type.EmptyTypes, null);
                Methods[key] = m;
            }
            try { m?.Invoke(b, null); }
            catch (TargetInvocationException e) { Console.WriteLine($"[engine] {b.GetType().Name}.{method}: {e.InnerException}"); }
        }
    }
}
