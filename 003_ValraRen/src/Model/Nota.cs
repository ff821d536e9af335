/*
 * Star rating whose implicit values equal the star count, from 0 to 5.
 */
namespace ValraRen.Model;

public enum Nota
{
    ZeroEstrelas,
    UmaEstrela,
    DuasEstrelas,
    TresEstrelas,
    QuatroEstrelas,
    CincoEstrelas
}
