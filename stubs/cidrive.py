#!/usr/bin/python3
"""Stand-in for a Windows drive: a FUSE file system that mirrors a backing folder and ignores
the case of file names. Every path component is found whatever its case, a new name keeps the
case it was made with, and a rename that changes only the case goes through.
Usage: cidrive.py BACKING MOUNTPOINT   (runs in the foreground; cidrive.sh mounts and unmounts)"""
import errno, os, sys, threading
from fusepy import FUSE, FuseOSError, Operations


class CaseInsensitive(Operations):
    def __init__(self, root):
        self.root = os.path.realpath(root)
        self.lock = threading.RLock()

    def _find(self, folder, name):
        """The entry of folder whose name equals name but for case, or None."""
        if os.path.lexists(os.path.join(folder, name)):
            return name
        try:
            low = name.lower()
            for entry in os.listdir(folder):
                if entry.lower() == low:
                    return entry
        except OSError:
            pass
        return None

    def _real(self, path):
        real = self.root
        for part in [p for p in path.split('/') if p]:
            found = self._find(real, part)
            real = os.path.join(real, found if found is not None else part)
        return real

    def access(self, path, mode):
        if not os.access(self._real(path), mode):
            raise FuseOSError(errno.EACCES)

    def chmod(self, path, mode):
        return os.chmod(self._real(path), mode)

    def chown(self, path, uid, gid):
        return os.chown(self._real(path), uid, gid)

    def getattr(self, path, fh=None):
        st = os.lstat(self._real(path))
        return dict((k, getattr(st, k)) for k in ('st_atime', 'st_ctime', 'st_gid', 'st_mode',
                                                  'st_mtime', 'st_nlink', 'st_size', 'st_uid'))

    def readdir(self, path, fh):
        return ['.', '..'] + os.listdir(self._real(path))

    def readlink(self, path):
        return os.readlink(self._real(path))

    def mknod(self, path, mode, dev):
        return os.mknod(self._real(path), mode, dev)

    def mkdir(self, path, mode):
        return os.mkdir(self._real(path), mode)

    def rmdir(self, path):
        return os.rmdir(self._real(path))

    def unlink(self, path):
        return os.unlink(self._real(path))

    def symlink(self, name, target):
        return os.symlink(target, self._real(name))

    def link(self, target, name):
        return os.link(self._real(name), self._real(target))

    def rename(self, old, new):
        with self.lock:
            src = self._real(old)
            parent, name = os.path.split(new.rstrip('/'))
            folder = self._real(parent)
            existing = self._find(folder, name)
            dst = os.path.join(folder, name)
            if existing is not None and existing != name:
                other = os.path.join(folder, existing)
                if os.path.samefile(other, src):
                    dst = os.path.join(folder, name)
                else:
                    dst = other
            return os.rename(src, dst)

    def statfs(self, path):
        st = os.statvfs(self._real(path))
        return dict((k, getattr(st, k)) for k in ('f_bavail', 'f_bfree', 'f_blocks', 'f_bsize',
                                                  'f_favail', 'f_ffree', 'f_files', 'f_flag',
                                                  'f_frsize', 'f_namemax'))

    def truncate(self, path, length, fh=None):
        with open(self._real(path), 'r+') as f:
            f.truncate(length)

    def utimens(self, path, times=None):
        return os.utime(self._real(path), times)

    def open(self, path, flags):
        return os.open(self._real(path), flags)

    def create(self, path, mode, fi=None):
        return os.open(self._real(path), os.O_WRONLY | os.O_CREAT | os.O_TRUNC, mode)

    def read(self, path, length, offset, fh):
        return os.pread(fh, length, offset)

    def write(self, path, buf, offset, fh):
        return os.pwrite(fh, buf, offset)

    def flush(self, path, fh):
        return None

    def release(self, path, fh):
        return os.close(fh)

    def fsync(self, path, fdatasync, fh):
        return os.fsync(fh)


if __name__ == '__main__':
    FUSE(CaseInsensitive(sys.argv[1]), sys.argv[2], foreground=True, nothreads=True, entry_timeout=0, attr_timeout=0, negative_timeout=0)
