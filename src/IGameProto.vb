' Exposes a settable BasicEffect plus a read-only camera position and unit size.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Public Interface IGameProto

    Property Effect As BasicEffect

    ReadOnly Property CameraPosition As Vector3

    ReadOnly Property UnitSize As Single

End Interface
